' Helpers of the FR_MANT form for three separate jobs: laying out instruction text as indented
' multi-line text, reading one line from a serial device, and capturing a handwritten signature on
' a picture box and saving it as an image, plus small PDF-printing and messaging helpers.
' Sangrado_Acciones is recursive: it splits the text with Get_Partes and Get_Campos, fills default
' names into empty fields of some instructions, and lays out each nested field one tab deeper. The
' serial routines share com1, so Abre_Com1 must run before Get_Linea_Etiquetadora, and Cierra_Com1
' releases the port. The signature routines share Firmar_bit and the Firmar_ pen state;
' Firmar_Borrar creates the bitmap that the mouse handlers draw on and that Firmar_Guardar writes
' to disk.
Imports System.IO.Ports
Imports System.ServiceProcess
Imports MailKit
Imports MimeKit
Imports CrystalDecisions.CrystalReports.Engine
Imports WinSCP
Imports gma.qrcodenet.encoder
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Region " DECLARACIONES POR EL DISEÑADOR "
#End Region

#Region " DECLARACION DE VARIABLES GLOBALES "

#End Region

#Region " Sangrado de ACCIONES PARA DPCACCI "

    ''' <summary>
    ''' Returns the instruction text rebuilt with line breaks and tabs. Nivel is the number of tabs
    ''' for the current depth, and each nested field is passed back into this function with Nivel +
    ''' 1. Text that is a single part and holds no "FUN-" comes back unchanged.
    ''' </summary>
    Function Sangrado_Acciones(ByVal Acciones As String, ByVal Nivel As Int16) As String
        Dim Sangra_Acciones As String
        Dim Acciones_OK As String
        Dim Partes() As String
        Dim Partes2() As String
        Dim Cuerpo() As String
        Dim SangraIparte As Int16
        Dim Ind As Int16
        Dim Lan_I As String
        Dim NO_Sangra_Parte As Boolean
        Dim NO_HACER As Boolean


        ' A non-empty input wrapped wholly in parentheses sets NO_Sangra_Parte, so the laid-out
        ' body gets its parentheses back at the end. Input that opens with "(" but does not close
        ' with ")" is returned as Cadena left it.
        NO_Sangra_Parte = False
        If Nada(Acciones) = False Then
            Acciones = Cadena(Acciones)
            If Mid$(Acciones, 1, 1) = "(" _
                And Mid$(Acciones, Len(Acciones), 1) = ")" Then
                NO_Sangra_Parte = True
            Else
                If Mid$(Acciones, 1, 1) = "(" Then
                    Acciones_OK = Acciones
                    GoTo FIN_DE_ESTA
                Else
                    NO_Sangra_Parte = False
                End If
            End If
        End If
        If InStr(Acciones, ".ACC.") > 0 Then
            If InStr(Acciones, "FUN-") > 0 And Mid$(Acciones, Len(Acciones) - 1, 2) = ")." Then
                Dim Posicion_ACC As Int16
                Dim Acciones_OK2 As String

                ' For "(FUN-A).ACC.(B).", which is 16 characters, ".ACC." starts at 8. The head is
                ' characters 1-12, "(FUN-A).ACC.". The tail is 3 characters from position 13,
                ' "(B)", which is laid out at level 0. The final "." is dropped from the tail and
                ' added back on its own line.
                Posicion_ACC = CInt(InStr(Acciones, ".ACC."))
                Acciones_OK2 = Mid$(Acciones, 1, Posicion_ACC + 4) + vbCrLf + Sangrado_Acciones(Mid$(Acciones, Posicion_ACC + 5, Len(Acciones) - (Posicion_ACC + 5)), 0) + vbCrLf + "."
                Acciones_OK = Acciones_OK2
                GoTo FIN_DE_ESTA
            End If
        End If

        ' Sangra_Acciones collects the output of the generic layout further down. Every branch
        ' sets Acciones_OK before reaching FIN_DE_ESTA.
        Sangra_Acciones = ""
        Partes = Get_Partes(Acciones)

        '----------------------------------------------------------------------------------------------------
        ''' llamada a sangrado desde DPCACCI
        '----------------------------------------------------------------------------------------------------
        If UBound(Partes) = 1 Then
            ' A single part with no "FUN-" instruction needs no layout.
            If InStr(Acciones, "FUN-") = 0 Then
                Acciones_OK = Acciones
                GoTo FIN_DE_ESTA
            End If
            '----------------------------------------------------------------------------
            ''' Adecua nuevas adquisiciones (Se restaura desde DPCACCI)
            '----------------------------------------------------------------------------
            'FUN-MENSAJE-CA
            If Mid$(Acciones, 1, 16) = "(FUN-MENSAJE-CA=" Then
                ' Forcing the upper bound to 5 drops any extra fields and adds missing ones as
                ' Nothing, so indices 4 and 5 always exist before they are tested.
                Cuerpo = Get_Campos(Partes(1))
                If UBound(Cuerpo) <> 5 Then ReDim Preserve Cuerpo(5)
                NO_HACER = False
                If Nada(Cuerpo(4)) = True Then
                    NO_HACER = True
                    Cuerpo(4) = "ACCFIN"
                End If
                If Nada(Cuerpo(5)) = True Then
                    NO_HACER = True
                    Cuerpo(5) = "NOFIJO"
                End If

                ' The fields are joined again with "|", the last bar is trimmed, and the text is
                ' parsed again, so the steps below see the completed instruction. For example,
                ' fields "FUN-MENSAJE-CA=X", "a", "b", "", "" give
                ' "(FUN-MENSAJE-CA=X|a|b|ACCFIN|NOFIJO)".
                If NO_HACER = True Then
                    Acciones = "("
                    For Ind = 1 To UBound(Cuerpo)
                        Acciones = Acciones + Cuerpo(Ind) + "|"
                    Next
                    Acciones = Mid$(Acciones, 1, Len(Acciones) - 1)
                    Acciones = Acciones + ")"
                    Partes = Get_Partes(Acciones)
                End If
            End If
            If Mid$(Acciones, 1, 16) = "(FUN-BUCLEDATOS=" Or Mid$(Acciones, 1, 16) = "(FUN-BUCLEDATO2=" Then
                Cuerpo = Get_Campos(Partes(1))
                ' The loop body (field 2) moves to a new line one level deeper. Partes is not read
                ' again here, so later checks still use the original parts.
                Acciones = "(" + Cuerpo(1) + "|" + vbCrLf + Sangrado_Acciones(Cuerpo(2), Nivel + 1) + ")"
            End If
            ' A 13-character prefix matches FUN-TEMPORIZAR and FUN-TEMPORIZ01 to 20.
            If Mid$(Acciones, 1, 13) = "(FUN-TEMPORIZ" Then
                Cuerpo = Get_Campos(Partes(1))
                ' The first 16 characters, such as "(FUN-TEMPORIZ01=", stay as the header. Mid$
                ' from position 16 skips 15 characters of field 1, the length of
                ' "FUN-TEMPORIZ01=". At Nivel 1, the "|" before field 2 gets 2 tabs and the
                ' closing ")" gets 1 tab.
                Acciones = Mid$(Acciones, 1, 16) + vbCrLf _
                    + Sangrado_Acciones(Mid$(Cuerpo(1), 16, Len(Cuerpo(1))), Nivel + 1) _
                    + Replace(Space(Nivel + 1), " ", vbTab) + "|" + Cuerpo(2) + vbCrLf _
                    + Replace(Space(Nivel), " ", vbTab) + ")"
                Acciones_OK = Acciones
                GoTo FIN_DE_ESTA
            End If
            If Mid$(Acciones, 1, 16) = "(FUN-FIN-TECLEA=" Then
                Cuerpo = Get_Campos(Partes(1))
                ' Same layout as the timer branch, but with only one body and no second field. The
                ' body's tabs are added here explicitly.
                Acciones = Mid$(Acciones, 1, 16) + vbCrLf _
                    + Replace(Space(Nivel + 1), " ", vbTab) + Sangrado_Acciones(Mid$(Cuerpo(1), 16, Len(Cuerpo(1))), Nivel + 1) _
                    + vbCrLf + Replace(Space(Nivel), " ", vbTab) + ")"
                Acciones_OK = Acciones
                GoTo FIN_DE_ESTA
            End If

            'FUN-CONDVALORS
            If Mid$(Acciones, 1, 16) = "(FUN-CONDVALORS=" Then
                ' The instruction must have exactly 3 fields. If it does not, a warning is shown
                ' and the text falls through to the generic layout with no defaults filled in.
                Cuerpo = Get_Campos(Partes(1))
                If UBound(Cuerpo) <> 3 Then
                    MsgBox("AVISO: Instrucción " + vbCrLf + vbCrLf + Acciones + vbCrLf + vbCrLf + "Número de campos erróneo")
                Else
                    ' Empty branch fields 2 and 3 receive default names, and the instruction is
                    ' rebuilt only if at least one of them was filled.
                    NO_HACER = False
                    If Nada(Cuerpo(2)) = True Then
                        NO_HACER = True
                        Cuerpo(2) = "CONDACCSI"
                    End If
                    If Nada(Cuerpo(3)) = True Then
                        NO_HACER = True
                        Cuerpo(3) = "CONDACCNO"
                    End If

                    If NO_HACER = True Then
                        Acciones = "(" + Cuerpo(1) + "|" + Cuerpo(2) + "|" + Cuerpo(3) + ")"
                        Partes = Get_Partes(Acciones)
                    End If
                End If
            End If
            'FUN-INSTRUCSQX
            If Mid$(Acciones, 1, 16) = "(FUN-INSTRUCSQX=" Then
                Cuerpo = Get_Campos(Partes(1))
                ' The same scheme as above with 4 fields: defaults fill fields 2 to 4.
                If UBound(Cuerpo) <> 4 Then
                    MsgBox("AVISO: Instrucción " + vbCrLf + vbCrLf + Acciones + vbCrLf + vbCrLf + "Número de campos erróneo")
                Else
                    NO_HACER = False
                    If Nada(Cuerpo(2)) = True Then
                        NO_HACER = True
                        Cuerpo(2) = "SQXACCINI"
                    End If
                    If Nada(Cuerpo(3)) = True Then
                        NO_HACER = True
                        Cuerpo(3) = "SQXACCFIN"
                    End If
                    If Nada(Cuerpo(4)) = True Then
                        NO_HACER = True
                        Cuerpo(4) = "SQXACCERR"
                    End If

                    If NO_HACER = True Then
                        Acciones = "(" + Cuerpo(1) + "|" + Cuerpo(2) + "|" + Cuerpo(3) + "|" + Cuerpo(4) + ")"
                        Partes = Get_Partes(Acciones)
                    End If
                End If
            End If
            'FUN-ASIGNASELX
            If Mid$(Acciones, 1, 16) = "(FUN-ASIGNASELX=" Then
                Cuerpo = Get_Campos(Partes(1))
                ' The same scheme with 5 fields: field 2 is kept as given, and defaults fill
                ' fields 3 to 5.
                If UBound(Cuerpo) <> 5 Then
                    MsgBox("AVISO: Instrucción " + vbCrLf + vbCrLf + Acciones + vbCrLf + vbCrLf + "Número de campos erróneo")
                Else
                    NO_HACER = False
                    If Nada(Cuerpo(3)) = True Then
                        NO_HACER = True
                        Cuerpo(3) = "SELXACCINI"
                    End If
                    If Nada(Cuerpo(4)) = True Then
                        NO_HACER = True
                        Cuerpo(4) = "SELXACCFIN"
                    End If
                    If Nada(Cuerpo(5)) = True Then
                        NO_HACER = True
                        Cuerpo(5) = "SELXACCERR"
                    End If

                    If NO_HACER = True Then
                        Acciones = "(" + Cuerpo(1) + "|" + Cuerpo(2) + "|" + Cuerpo(3) + "|" + Cuerpo(4) + "|" + Cuerpo(5) + ")"
                        Partes = Get_Partes(Acciones)
                    End If
                End If
            End If
            'FUN-ACTU-LISTX
            If Mid$(Acciones, 1, 16) = "(FUN-ACTU-LISTX=" Then
                Cuerpo = Get_Campos(Partes(1))
                ' The same scheme with 6 fields: defaults fill fields 3 to 6.
                If UBound(Cuerpo) <> 6 Then
                    MsgBox("AVISO: Instrucción " + vbCrLf + vbCrLf + Acciones + vbCrLf + vbCrLf + "Número de campos erróneo")
                Else
                    NO_HACER = False
                    If Nada(Cuerpo(3)) = True Then
                        NO_HACER = True
                        Cuerpo(3) = "NOSEUSA"
                    End If
                    If Nada(Cuerpo(4)) = True Then
                        NO_HACER = True
                        Cuerpo(4) = "LISTXACCINI"
                    End If
                    If Nada(Cuerpo(5)) = True Then
                        NO_HACER = True
                        Cuerpo(5) = "LISTXACCFIN"
                    End If
                    If Nada(Cuerpo(6)) = True Then
                        NO_HACER = True
                        Cuerpo(6) = "LISTXACCERR"
                    End If
                    ' The rebuild needs a non-empty field 2. When that field opens with "(" but
                    ' does not end with ")", it is wrapped in an extra pair of parentheses.
                    If NO_HACER = True And Not Nada(Cuerpo(2)) Then
                        If Mid(Cuerpo(2), 1, 1) = "(" And Mid(Cuerpo(2), Len(Cuerpo(2)), 1) <> ")" Then
                            Cuerpo(2) = "(" + Cuerpo(2) + ")"
                        End If
                        Acciones = "(" + Cuerpo(1) + "|" + Cuerpo(2) + "|" + Cuerpo(3) + "|" + Cuerpo(4) + "|" + Cuerpo(5) + "|" + Cuerpo(6) + ")"
                        Partes = Get_Partes(Acciones)
                    End If
                End If
            End If

            'JALMERA INSTRUCCIONES(SIN SUBPARENTESIS Y CON PARTES = 2 PORQUE TIENEN PARENTESIS)
            If InStr("(FUN-TOTALESDO1," _
                        + "(FUN-CSV-DATC--," _
                        + "(FUN-ENLACECDCM=," _
                        + "(FUN-TEMP-ALERT=," _
                        + "(FUN-REEMPLAZAR=," _
                        + "(FUN-AVISO-BEEP=," _
                        + "(FUN-GRAB-REGIS=," _
                        + "(FUN-GRAB-REGIL=," _
                        + "(FUN-FTP-BORRAF=," _
                        + "(FUN-CAMBIA-ATT=," _
                        + "(FUN-PRECIO-LIN=," _
                        + "(FUN-FTP-SUBIRF=," _
                        + "(FUN-LINDPCFRUT=," _
                        + "(FUN-BORRA-FILA=," _
                        + "(FUN-ASIGNASELE," _
                        + "(FUN-ENVIAR-EMA," _
                        + "(FUN-GRAB-REGIX=," _
                        + "(FUN-CAMBIA-CSS=," _
                        + "(FUN-MODIFI-LIS=," _
                        + "(FUN-CONSTRUYEW=," _
                        + "(FUN-BOTVISIBLE=," _
                        + "(FUN-TXTVISIBLE=," _
                        + "(FUN-LBLVISIBLE=," _
                        + "(FUN-RECALC-EXI=," _
                        + "(FUN-PROCESATRA=," _
                        + "(FUN-MOD-CFGPRE=," _
                        + "(FUN-CONSTRUYE-=," _
                        + "(FUN-MENSAJE-CA," _
                        + "(FUN-CARTERADOC," _
                        + "(FUN-ABRE-PANTA," _
                        + "(FUN-ETIQUETAS-," _
                        + "(FUN-DESBLOQDOC," _
                        + "(FUN-ENLACE-C-A," _
                        + "(FUN-CCOLOR-TXT," _
                        + "(FUN-ENVIAR-FIC," _
                        + "(FUN-ESTILO-CSS," _
                        + "(FUN-CAMBIA-ACC,", Mid$(Acciones, 1, 15)) > 0 And UBound(Get_Partes(Acciones)) = 1 Then
                ' The list is one comma-joined string searched for the first 15 characters of the
                ' text. "(" only starts entries, so a match means the prefix equals the start of
                ' an entry, and a trailing "=" in an entry plays no part. A listed instruction
                ' that is a single part stays on one line.
                Acciones_OK = Acciones
                GoTo FIN_DE_ESTA
            End If
            '----------------------------------------------------------------------------
            Cuerpo = Get_Campos(Partes(1))
            ' An instruction with at most two fields stays on one line unless it is one of the
            ' listed timers or conditions. Anything with more fields, or a listed timer or
            ' condition, has its fields laid out one by one.
            If UBound(Cuerpo) <= 2 And InStr("(FUN-TEMPORIZAR," _
                                            + "(FUN-TEMPORIZ01," _
                                            + "(FUN-TEMPORIZ02," _
                                            + "(FUN-TEMPORIZ03," _
                                            + "(FUN-TEMPORIZ04," _
                                            + "(FUN-TEMPORIZ05," _
                                            + "(FUN-TEMPORIZ06," _
                                            + "(FUN-TEMPORIZ07," _
                                            + "(FUN-TEMPORIZ08," _
                                            + "(FUN-TEMPORIZ09," _
                                            + "(FUN-TEMPORIZ10," _
                                            + "(FUN-TEMPORIZ11," _
                                            + "(FUN-TEMPORIZ12," _
                                            + "(FUN-TEMPORIZ13," _
                                            + "(FUN-TEMPORIZ14," _
                                            + "(FUN-TEMPORIZ15," _
                                            + "(FUN-TEMPORIZ16," _
                                            + "(FUN-TEMPORIZ17," _
                                            + "(FUN-TEMPORIZ18," _
                                            + "(FUN-TEMPORIZ19," _
                                            + "(FUN-TEMPORIZ20," _
                                            + "(FUN-FIN-TECLEA," _
                                            + "(FUN-REGULARIZA," _
                                            + "(FUN-SI-ES-PEST," _
                                            + "(FUN-COND-MODIF," _
                                            + "(FUN-COND-VITXT," _
                                            + "(FUN-COND-MO-AL," _
                                            + "(FUN-COND-EDITA," _
                                            + "(FUN-COND-ENTXT," _
                                            + "(FUN-COND-VIBOT," _
                                            + "(FUN-COND-SQLSE," _
                                            + "(FUN-COND-WILCA," _
                                            + "(FUN-COND-CONSU," _
                                            + "(FUN-COND-ULTLI," _
                                            + "(FUN-COND-CANCE," _
                                            + "(FUN-COND-ACTIV," _
                                            + "(FUN-COND-CARGA," _
                                            + "(FUN-COND-BUSCA," _
                                            + "(FUN-COND-EDLIS," _
                                            + "(FUN-COND-ENBOT," _
                                            + "(FUN-COND-MOLIS," _
                                            + "(FUN-COND-EAN13," _
                                            + "(FUN-COND-NUEVA," _
                                            + "(FUN-COND-ALTAS," _
                                            + "(FUN-COND-MODIF,", Mid$(Acciones, 1, 15)) = 0 Then
                Acciones_OK = Acciones
            Else
                ' Example at Nivel 0 with single-part plain fields F1, F2 and F3, each returned
                ' unchanged by recursion. The output is "F1|", then a new line with a tab and
                ' "F2", then a tab and "|", then a tab and "F3".
                For Ind = 1 To UBound(Cuerpo)
                    Partes2 = Get_Partes(Cuerpo(Ind))
                    ' "SI" marks a field that is a single part, which gets its tabs here. A
                    ' multi-part field ("NO") gets its tabs from the recursive call's own per-part
                    ' loop.
                    If UBound(Partes2) = 1 Then
                        Lan_I = "SI"
                    Else
                        Lan_I = "NO"
                    End If
                    If InStr("(FUN-TOTALESDO1," _
                        + "(FUN-CSV-DATC--," _
                        + "(FUN-ENLACECDCM=," _
                        + "(FUN-TEMP-ALERT=," _
                        + "(FUN-REEMPLAZAR=," _
                        + "(FUN-AVISO-BEEP=," _
                        + "(FUN-GRAB-REGIS=," _
                        + "(FUN-GRAB-REGIL=," _
                        + "(FUN-FTP-BORRAF=," _
                        + "(FUN-CAMBIA-ATT=," _
                        + "(FUN-PRECIO-LIN=," _
                        + "(FUN-FTP-SUBIRF=," _
                        + "(FUN-LINDPCFRUT=," _
                        + "(FUN-BORRA-FILA=," _
                        + "(FUN-ASIGNASELE," _
                        + "(FUN-ENVIAR-EMA," _
                        + "(FUN-GRAB-REGIX=," _
                        + "(FUN-CAMBIA-CSS=," _
                        + "(FUN-MODIFI-LIS=," _
                        + "(FUN-CONSTRUYEW=," _
                        + "(FUN-BOTVISIBLE=," _
                        + "(FUN-TXTVISIBLE=," _
                        + "(FUN-LBLVISIBLE=," _
                        + "(FUN-RECALC-EXI=," _
                        + "(FUN-PROCESATRA=," _
                        + "(FUN-MOD-CFGPRE=," _
                        + "(FUN-CONSTRUYE-=," _
                        + "(FUN-MENSAJE-CA," _
                        + "(FUN-CARTERADOC," _
                        + "(FUN-ABRE-PANTA," _
                        + "(FUN-ETIQUETAS-," _
                        + "(FUN-DESBLOQDOC," _
                        + "(FUN-ENLACE-C-A," _
                        + "(FUN-CCOLOR-TXT," _
                        + "(FUN-ENVIAR-FIC," _
                        + "(FUN-ESTILO-CSS," _
                        + "(FUN-CAMBIA-ACC,", Mid$(Cuerpo(Ind), 1, 15)) > 0 And UBound(Partes2) = 1 Then
                        Lan_I = "SI"
                    End If
                    ' A line break goes before every non-empty field except the first, so the
                    ' first field stays on the opening line.
                    If Ind <> 1 AndAlso Nada(Cuerpo(Ind)) = False Then Sangra_Acciones = Sangra_Acciones + vbCrLf
                    ' Every field but the last is followed by "|". After the first field the bar
                    ' follows directly; later bars go on their own line at Nivel + 1 tabs.
                    If Ind <> UBound(Cuerpo) Then
                        If Ind <> 1 Then
                            If Lan_I = "SI" Then
                                Sangra_Acciones = Sangra_Acciones + Replace(Space(Nivel + 1), " ", vbTab) + Sangrado_Acciones(Cuerpo(Ind), Nivel + 1)
                            Else
                                Sangra_Acciones = Sangra_Acciones + Sangrado_Acciones(Cuerpo(Ind), Nivel + 1)
                            End If
                        Else
                            Sangra_Acciones = Sangra_Acciones + Sangrado_Acciones(Cuerpo(Ind), Nivel + 1)
                        End If
                        If Ind <> 1 Then
                            If Lan_I = "SI" Then
                                Sangra_Acciones = Sangra_Acciones + vbCrLf
                            End If
                            Sangra_Acciones = Sangra_Acciones + Replace(Space(Nivel + 1), " ", vbTab) + "|"
                        Else
                            Sangra_Acciones = Sangra_Acciones + "|"
                        End If
                    Else
                        If Ind = 1 Then
                            Sangra_Acciones = Sangra_Acciones + Sangrado_Acciones(Cuerpo(Ind), Nivel + 1)
                        Else
                            ' An empty last field that is a single part adds nothing, which leaves
                            ' the text ending right after the preceding "|".
                            If Lan_I = "SI" Then
                                If Not Nada(Cuerpo(Ind)) Then
                                    Sangra_Acciones = Sangra_Acciones + Replace(Space(Nivel + 1), " ", vbTab) + Sangrado_Acciones(Cuerpo(Ind), Nivel + 1)
                                End If
                            Else
                                Sangra_Acciones = Sangra_Acciones + Sangrado_Acciones(Cuerpo(Ind), Nivel + 1)
                            End If
                        End If
                    End If
                Next
                ' The parentheses taken off at the start are restored here, and Lan_I still holds
                ' the value for the last field. If the last field is a non-empty single part, ")"
                ' goes on a new line with Nivel tabs. If it is empty, ")" closes directly.
                If NO_Sangra_Parte = True Then
                    If Lan_I = "SI" Then
                        If Nada(Cuerpo(UBound(Cuerpo))) Then
                            Sangra_Acciones = "(" + Sangra_Acciones + ")"
                        Else
                            Sangra_Acciones = "(" + Sangra_Acciones + vbCrLf + Replace(Space(Nivel), " ", vbTab) + ")"
                        End If
                    Else
                        ' Multi-part output from the generic loop already ends with a line break,
                        ' so ")" with Nivel tabs lands on its own line.
                        Sangra_Acciones = "(" + Sangra_Acciones + Replace(Space(Nivel), " ", vbTab) + ")"
                    End If
                End If
                Acciones_OK = Sangra_Acciones
                GoTo FIN_DE_ESTA
            End If
        Else
            '----------------------------------------------------------------------------------------------------
            ''' llamada normal a sangrado
            '----------------------------------------------------------------------------------------------------
            For SangraIparte = 1 To UBound(Partes)
                If NO_Sangra_Parte Then
                    ' Each part gets its own line at Nivel tabs. When the whole input was in
                    ' parentheses, each part is wrapped again before the call, so it takes the
                    ' single-part path at the same level.
                    Sangra_Acciones = Sangra_Acciones + Replace(Space(Nivel), " ", vbTab) + Sangrado_Acciones("(" + Partes(SangraIparte) + ")", Nivel) + vbCrLf
                Else
                    Sangra_Acciones = Sangra_Acciones + Replace(Space(Nivel), " ", vbTab) + Sangrado_Acciones(Partes(SangraIparte), Nivel) + vbCrLf
                End If
            Next

            ' Each "[SANGRA]" marker is followed by a line break. If Get_Partes yields no parts
            ' after index 0, the loop does not run and the result is an empty string.
            Sangra_Acciones = Replace(Sangra_Acciones, "[SANGRA]", "[SANGRA]" + vbCrLf)
            Acciones_OK = Sangra_Acciones

        End If

        '---------------------------------------------------------------------------------------------------
FIN_DE_ESTA:

        Return Acciones_OK
    End Function

#End Region

#Region " Conecta_Etiquetadora_vb8 "

    ''' <summary>
    ''' Opens the port named in ParPesajecom and configures it from the Par* settings. An empty name
    ''' leaves com1 untouched.
    ''' </summary>
    Public Sub Abre_Com1()
        If ParPesajecom = "" Then Exit Sub
        com1 = New SerialPort
        ' OpenSerialPort returns a port that is already open, so the settings below are applied to
        ' an open port.
        com1 = My.Computer.Ports.OpenSerialPort(ParPesajecom)
        com1.BaudRate = ParBaudrate
        ' Any letter other than E, O or N leaves the parity the port already has.
        If ParParity = "E" Then com1.Parity = Parity.Even
        If ParParity = "O" Then com1.Parity = Parity.Odd
        If ParParity = "N" Then com1.Parity = Parity.None
        com1.DataBits = ParDataBits
        com1.StopBits = CInt(ParStopBits)
        com1.Handshake = IO.Ports.Handshake.XOnXOff
        ' The 100 ms read timeout sets the length of each wait in Get_Linea_Etiquetadora, which
        ' allows 100 such reads.
        com1.ReadTimeout = 100

    End Sub

    ''' <summary>
    ''' Closes the port and drops the reference, so a later Abre_Com1 starts from a new port.
    ''' Nothing happens when com1 is Nothing.
    ''' </summary>
    Public Sub Cierra_Com1()
        If Not com1 Is Nothing Then
            com1.Close()
            com1.Dispose()
            com1 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the line read in Linea, sets Is_Ok when a full line arrived, and puts the reason for
    ''' a failure in Msg. Prueba = "PRUEBA" shows the line for editing.
    ''' </summary>
    Public Sub Get_Linea_Etiquetadora(ByRef Linea As String, ByRef Is_Ok As Boolean, ByRef Msg As String, ByVal Prueba As String)
        ' Only ParPesaje "8" reads from the port. This early exit does not touch Leyendo_Peso.
        If ParPesaje <> "8" Then
            Linea = ""
            Is_Ok = False
            Msg = ""
            Exit Sub
        End If

        Dim Ch As Integer
        Dim RecvStr As String

        Ch = 0
        Linea = ""
        Is_Ok = False
        ' Leyendo_Peso stays True for the whole read, and each exit below sets it back to False.
        Leyendo_Peso = True

        RecvStr = ""

        Dim Timeout As Int32 = 0

        ' The loop ends on a CR or LF arriving after more than 10 printable characters, or on a
        ' read error other than a timeout. Read timeouts and shorter lines keep it going for up to
        ' 100 reads (about 10 seconds at 100 ms each), then it gives up with no line. DoEvents keeps the form
        ' responsive meanwhile, so other events of the form can run during the wait.
        Do
            Application.DoEvents()
            Try
                ' The counter rises on every read, including reads that return a character, so a
                ' line must finish within 100 reads in total.
                Timeout += 1
                Ch = com1.ReadChar
            Catch ex As TimeoutException
                InStr(ex.ToString, "Timeout")
                ' A timeout becomes character 0, which is below 32, so nothing is appended and the
                ' loop tries again.
                Ch = 0
            Catch ex As Exception
                ' Any other read error ends the call with Is_Ok False and Linea empty.
                Msg = ex.Message
                Is_Ok = False
                Leyendo_Peso = False
                Exit Sub
            End Try

            ' Control characters, including CR and LF, are kept out of the text.
            If Ch >= 32 Then RecvStr = RecvStr & Chr(Ch)
            ' A short reading such as "12.5 KG" (7 characters) followed by CR does not end the
            ' loop, so the text of the next line is appended to it.
            If Len(RecvStr) > 10 And (Ch = 10 Or Ch = 13) Then Exit Do
            If Timeout >= 100 Then
                Msg = "La etiquetadora no responde"
                Leyendo_Peso = False
                Exit Sub
            End If

        Loop

        ' Msg is not cleared on success, so callers should rely on Is_Ok.
        Is_Ok = True
        Linea = Linea + RecvStr

        If Prueba = "PRUEBA" Then
            ' Whatever text the InputBox returns replaces Linea. That includes the "Línea Ok>" and
            ' "<" markers if the user leaves them, or an empty string if the user cancels.
            Linea = InputBox("LINEA OK", "LINEA OK", "Línea Ok>" + Linea + "<")
        End If

        Leyendo_Peso = False

    End Sub


#End Region

    ''' <summary>
    ''' Prints a PDF by starting the program found through Abre_Fichero with print switches.
    ''' </summary>
    Function PrintPDF(inFile As String) As Boolean
        Dim oProcess As New Process()
        Dim Ruta_A As String = ""

        ' Ruta_A is passed to Abre_Fichero under the key "ACROBAT" and is then used as the program
        ' to start.
        Abre_Fichero("", "ACROBAT", False, Ruta_A)

        oProcess.StartInfo.FileName = Ruta_A
        ' inFile is passed in quotes, so a path with spaces reaches the reader as one argument.
        oProcess.StartInfo.Arguments = "/p /h """ & inFile & """"
        oProcess.StartInfo.UseShellExecute = True
        oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
        oProcess.Start()
        ' Close only releases this Process object; the started program keeps running.
        oProcess.Close()
        ' The function pauses with Retardo(10) and then returns True without checking whether
        ' printing happened.
        Retardo(10)
        Return True
    End Function

    Private Sub Whatsapp4()
        'muestra WhatsApp Web en un WebBrowser o en una ventana de Internet Explorer
        Try
            Dim wb As New WebBrowser
            ' Spaces become "+" so the text fits in the URI query string. The WebBrowser is not
            ' placed on any form, and any exception is swallowed.
            wb.Navigate("whatsapp://send?phone=34600000000&text=" & "hola que tal".Replace(" ", "+") & "")
        Catch ex As Exception
        End Try
    End Sub


#Region " FIRMA - FIRMA - FIRMA "


    '---------------- CONTROLES PARA EL FORMULARIO ----------------------------
    ' 1º - "FirmaPicture  (Picturebox)
    ' 2º - Boton de "Borrar" y "Guardar"
    '--------------------------------------------------------------------------

    '---------------------- DECLARACION DE VARIABLES - FIRMA --------------------

    '------------------------ PULSACION PULSACION ------------------------------
    Private Sub FirmaPicture_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Starts a stroke from the pressed point. This handler has no Handles clause, so it runs
        ' only when attached with AddHandler, as do the other picture handlers.
        Firmar_mdown = True
        Firmar_lastx = e.X : Firmar_lasty = e.Y
    End Sub

    '------------------------ MOVIMIENTO DEL RATON -----------------------------
    Private Sub FirmaPicture_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' A Graphics object and a pen are created and disposed on every mouse move, even with the
        ' button up. Firmar_bit must already exist, and Firmar_Borrar provides it.
        Dim objGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Firmar_bit)
        Dim p As New System.Drawing.Pen(System.Drawing.Color.Black, 2)

        ' --- Dibuja líneas ------------------------------------------------------       
        If Firmar_mdown Then

            ' A segment is drawn from the last point to the current one, and the last point is
            ' then moved forward, so the segments join into one continuous stroke. Assigning Image
            ' again makes the picture box show the change.
            objGraphics.DrawLine(p, Firmar_lastx, Firmar_lasty, e.X, e.Y)
            FirmaPicture.Image = Firmar_bit
            Firmar_lastx = e.X : Firmar_lasty = e.Y

        End If
        p.Dispose()
        objGraphics.Dispose()
    End Sub

    '---------------------------- SOLTAR PULSACION -----------------------------
    Private Sub FirmaPicture_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' After release, mouse moves draw nothing until the next MouseDown.
        Firmar_mdown = False
    End Sub

    '------------------------ FIRMAR DATOS (Nombre + Proveedor ) --------------------
    Private Sub Firmar_Datos()
        Dim objGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Firmar_bit)

        objGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        Dim objFont As New Font("Times New Roman", 20, FontStyle.Regular)
        Dim objBrush As New SolidBrush(Color.Black)
        If Firma_Linea1 <> "" Then objGraphics.DrawString(Firma_Linea1, objFont, objBrush, New Point(10, 10))
        If Firma_Linea2 <> "" Then objGraphics.DrawString(Firma_Linea2, objFont, objBrush, New Point(10, 40))
        If Firma_Linea3 <> "" Then objGraphics.DrawString(Firma_Linea3, objFont, objBrush, New Point(10, 70))
        objBrush.Dispose()
        objFont.Dispose()
        objGraphics.Dispose()
        FirmaPicture.Image = Firmar_bit

    End Sub

    '--------------- BORRAR - BORRAR (Inicializa variable) -----------------------
    Private Sub Firmar_Borrar()
        ' The new white bitmap takes the picture box's current size, so strokes outside a later,
        ' larger box are not kept.
        Dim objBitmap As New Bitmap(FirmaPicture.Size.Width, FirmaPicture.Size.Height)
        Dim objGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(objBitmap)
        objGraphics.Clear(Color.White)
        objGraphics.Dispose()

        FirmaPicture.Image = objBitmap
        ' Firmar_bit and the displayed image are the same object, so strokes drawn later appear on
        ' screen and are the ones saved.
        Firmar_bit = CType(FirmaPicture.Image, Bitmap)

        Firmar_Datos() 'Dibuja los datos que en principio no ha borrado
    End Sub

    '------------------- GUARDAR GUARDAR - DEL BOTON GUARDAR DEL FORMULARIO ------
    Private Sub Firmar_Guardar()
        ' Any existing FIRMA.jpg in WsofysPath is deleted first, so Save writes a new file at that
        ' path.
        If Existe_fic(Comun_Publico.WsofysPath + "\FIRMA.jpg") Then
            Kill(Comun_Publico.WsofysPath + "\FIRMA.jpg")
        End If
        Firmar_bit.Save(Comun_Publico.WsofysPath + "\FIRMA.jpg")
    End Sub
#End Region

End Class
