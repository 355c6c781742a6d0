' Turns what a user types into the maintenance form's code fields into record keys, and evaluates
' arithmetic typed into a field. Buscar_Art and Buscar_Mae resolve a typed code, barcode or name
' into an article or account key through Datos queries. When only a name is given, they instead
' fill Loc_Acciones with an action script and simulate a click on the field's search button, as
' Buscar_Cli and Buscar_Pro also do for clients and suppliers. Elige_Prm opens the M-PRM screen
' prefiltered through the Comm_* fields. Accesos_Varios is a form-level string that caches whether
' optional tables are in use, so each check costs one query only once.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports SigPlusNET
Imports System.Runtime.InteropServices
Imports MimeKit
Imports System.Net.Http
Imports System.Net.Mail
Imports [Select].Pdf
Imports MailKit.Net.Imap
Imports MailKit
Imports MailKit.Search
Imports MailKit.Security


Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the resolved article code, the code unchanged, a code with "*" appended,
    ''' "ELIGE-PRM", or "". It also reports through ByRef Cantidad, Peso and Que_Hacer. Cantidad and
    ''' Peso are reset on entry, but Que_Hacer is written only by the EAN branches, so the caller
    ''' keeps whatever value it passed in otherwise.
    ''' </summary>
    Private Function Buscar_Art(CodArt As String, DesArt As String, CodCli As String, Eor As String, Boton_Art As String, CampoCod As String, CampoDes As String, Proveedor As String, ByRef Cantidad As Double, ByRef Peso As Double, ByRef Que_Hacer As String, Optional Cond_Adic As String = "") As String

        Dim EventoArgs As EventArgs = New EventArgs()
        Dim Tbl As DataSet
        Dim ArtOri, Ean, Str As String
        Dim Longitud As Double

        ArtOri = CodArt
        Cantidad = 0
        Peso = 0

        ' Nothing typed in either field gives an empty result and no side effects.
        If CodArt = "" And DesArt = "" Then Return ("")

        If Es_Ean128(CodArt) Then Return (CodArt) 'Para que en la pantalla de etiquetas de Ean128 no te busque nada

        'Viene en CodArt el Codigo de articulo o el EAN del articulo
        'Tambien puede venir un codigo alfanumerico como "AD-5"
        'O bien el nombre del articulo
        Tbl = Nothing
        ' Keeps the scanned text. CodArt is overwritten by later lookups, but the EANSELEC and
        ' ELIGE-PRM steps still need the text as typed.
        Ean = CodArt
        ' A code that already has a real description (not "*" and not the "*NO_EXISTE*" marker) is
        ' accepted as is, so an EAN without a match is not replaced.
        If CodArt <> "" And DesArt <> "*" And DesArt <> "*NO_EXISTE*" And Not Nada(DesArt, False) Then
            'Que no cambie el codigo porque ya te lo está diciendo, a lo mejor el E.A.N. no existe
            Return (CodArt)
        Else
            ' Only a description was typed. A name without wildcards is turned into a list search
            ' on the article screen. Nothing is looked up here, and the function falls through to
            ' return "".
            If CodArt = "" Then
                If Not wilcard(DesArt) Then
                    If Existe_Texto(CampoDes) Then Texto(CampoDes).Text = ""
                    'the DOWN gets the focus
                    No_Enfoque = True
                    If Not Nada(Cond_Adic, False) Then Comm_Par1 = "CONDICION_ADICIONAL=" & Cond_Adic
                    Loc_Acciones = "(FUN-BUSCAR-PAL=" & DesArt & ")(FUN-ENFOCA-LIS=)"
                    ' When the form has a client field for this file, a client assignment is put
                    ' in front of the search so the list opens already scoped to that client.
                    If Existe_Texto("CLI" & Fic) Then Loc_Acciones = "(FUN-ASIGNACION=#CLIENTE|" & TextoText("CLI" & Fic) & ")" & Loc_Acciones
                    Boton_Click(Boton(Boton_Art), EventoArgs)
                End If
            Else
                ' The lookup runs for codes without wildcards and for codes starting with "+",
                ' which select from PRM. Other wildcard codes go to the Else branch and are handed
                ' back untouched.
                If Not wilcard(CodArt) Or Mid(CodArt, 1, 1) = "+" Or (Not wilcard(CodArt) And Par("BUSSREPRM") = "S") Then
                    ' The SQL Server path always ends in a Return. The EANART/AEA/CO1ART chain
                    ' that follows is therefore reached only when SqlServer is false.
                    If SqlServer Then
                        ' Checks once whether AEA has any row and appends "|FICAEA=S" or
                        ' "|FICAEA=N" to Accesos_Varios. Later calls find "FICAEA" already there
                        ' and skip the query.
                        If InStr(Accesos_Varios, "FICAEA") = 0 Then
                            Tbl = Datos.Sel("SELECT TOP 1 EANAEA FROM AEA", "", "", False, False, "", "", False)
                            If Tbl.Tables(0).Rows.Count = 0 Then
                                Accesos_Varios = Accesos_Varios & "|FICAEA=" & "N"
                            Else
                                Accesos_Varios = Accesos_Varios & "|FICAEA=" & "S"
                            End If
                        End If
                        If InStr(Accesos_Varios, "FICAEA=S") > 0 Then
                            ' Single quotes in the scanned text are doubled so the value stays
                            ' inside the SQL string literal.
                            Tbl = Datos.Sel("SELECT DESAEA, CANAEA, ARTAEA, DESART FROM AEA INNER JOIN ART ON ARTAEA = CODART WHERE EANAEA = '" & Replace(CodArt, "'", "''") & "'", "", "", True, False, "", "", False)
                            If Tbl.Tables.Count > 0 Then
                                If Tbl.Tables(0).Rows.Count > 0 Then
                                    ' Outside M-ETX, the unit count of the AEA row becomes
                                    ' Cantidad. If the WCAN field holds a nonzero value, the count
                                    ' is multiplied by it and written back; for example, CANAEA 6
                                    ' with WCAN 2 gives 12.
                                    If Pantalla <> "M-ETX" Then
                                        Cantidad = Valor(Tbl.Tables(0).Rows(0).Item("CANAEA"))
                                        If Existe_Texto("WCAN") Then
                                            If Valor(TextoText("WCAN")) Then
                                                Cantidad = Cantidad * Valor(TextoText("WCAN"))
                                                Texto("WCAN").Text = Cantidad
                                            End If
                                        End If
                                    End If
                                    If Existe_Texto("DESAEA") Then
                                        ' An empty AEA description falls back to the description
                                        ' of the linked article.
                                        If Nada(Tbl.Tables(0).Rows(0).Item("DESAEA"), False) Then
                                            Texto("DESAEA").Text = Cadena(Tbl.Tables(0).Rows(0).Item("DESART"))
                                        Else
                                            Texto("DESAEA").Text = Cadena(Tbl.Tables(0).Rows(0).Item("DESAEA"))
                                        End If
                                    End If
                                    If Existe_Texto("CANAEA") Then Texto("CANAEA").Text = Cantidad
                                    ' On M-ETX the function stops once the AEA fields are shown,
                                    ' and returns the scanned text rather than an article code.
                                    If Pantalla = "M-ETX" Then
                                        Return (ArtOri)
                                    End If
                                Else
                                    If Existe_Texto("DESAEA") Then Texto("DESAEA").Text = ""
                                    If Existe_Texto("CANAEA") Then Texto("CANAEA").Text = 0
                                    If Pantalla = "M-ETX" Then
                                        Return (ArtOri)
                                    End If
                                End If
                            End If
                        End If
                        'Si es comodin intenta buscar en PRM
                        If wilcard(CodArt) And Mid(CodArt, 1, 1) = "+" Then
                            CodArt = "ELIGE-PRM"
                        Else
                            CodArt = Datos.PA_Buscar_Art(CodArt)
                            ' When the procedure finds nothing and the text is an EAN-13 starting
                            ' with 23, 25 or 26, characters 3–7 are taken as an article key and
                            ' characters 8–12 as a value with two decimals.
                            If CodArt = "" And (Mid(ArtOri, 1, 2) = "23" Or Mid(ArtOri, 1, 2) = "25" Or Mid(ArtOri, 1, 2) = "26") And Es_Ean13(ArtOri) Then
                                If Par("BALCO1ART") = "S" Then
                                    ' With BALCO1ART set, CO1ART is matched first against the five
                                    ' digits with a leading zero ("12345" becomes "012345"), then
                                    ' against their numeric form.
                                    Tbl = Datos.Sel("SELECT CODART FROM ART WHERE CO1ART = " & "'0" & Mid(ArtOri, 3, 5) & "'", "", "", False, False, "", "", False)
                                    If Tbl.Tables(0).Rows.Count > 0 Then
                                        CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                                    Else
                                        Tbl = Datos.Sel("SELECT CODART FROM ART WHERE CO1ART = " & "'" & Valor_Str(Valor(Mid(ArtOri, 3, 5))) & "'", "", "", False, False, "", "", False)
                                        If Tbl.Tables(0).Rows.Count > 0 Then
                                            CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                                        End If
                                    End If
                                Else
                                    ' Without BALCO1ART, three key forms are tried through
                                    ' PA_Buscar_Art in turn: the numeric value, the value with a
                                    ' leading "0", and the raw five digits.
                                    CodArt = Datos.PA_Buscar_Art(Valor(Mid(ArtOri, 3, 5)))
                                    If CodArt = "" Then
                                        CodArt = Datos.PA_Buscar_Art("0" & Mid(ArtOri, 3, 5))
                                        If CodArt = "" Then
                                            CodArt = Datos.PA_Buscar_Art((Mid(ArtOri, 3, 5)))
                                        End If
                                    End If
                                End If
                                If CodArt <> "" Then
                                    ' For example, "2312345012507" gives "01250", which is 12.50.
                                    ' With PV1ART 2.5 this yields 5 in Peso for KOUART "K", or 5
                                    ' in Cantidad otherwise. No division happens when PV1ART is
                                    ' not positive.
                                    Longitud = Valor(Mid(ArtOri, 8, 5)) / 100
                                    Tbl = Datos.Sel("SELECT PV1ART, KOUART FROM ART WHERE CODART = " & "'" & Replace(CodArt, "'", "''") & "'", "", "", False, False, "", "", False)
                                    If Tbl.Tables(0).Rows.Count > 0 Then
                                        If Tbl.Tables(0).Rows(0).Item("PV1ART") > 0 Then
                                            If Tbl.Tables(0).Rows(0).Item("KOUART") = "K" Then
                                                Peso = Longitud / Tbl.Tables(0).Rows(0).Item("PV1ART")
                                                Cantidad = 0
                                            Else
                                                Cantidad = Longitud / Tbl.Tables(0).Rows(0).Item("PV1ART")
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' Checks once whether any article has an EANART pattern ending in
                            ' "iiiii" or "ppppp", and caches the answer as USAEANESP in
                            ' Accesos_Varios.
                            If InStr(Accesos_Varios, "USAEANESP") = 0 Then
                                Tbl = Datos.Sel("SELECT TOP 1 CODART FROM ART WHERE EANART LIKE '%iiiii' OR EANART LIKE '%ppppp'", "", "", False, False, "", "", False)
                                If Tbl.Tables(0).Rows.Count = 0 Then
                                    Accesos_Varios = Accesos_Varios & "|USAEANESP=" & "N"
                                Else
                                    Accesos_Varios = Accesos_Varios & "|USAEANESP=" & "S"
                                End If
                            End If
                            If CodArt = "" And InStr(Accesos_Varios, "USAEANESP=S") > 0 Then
                                'Codigos EAN con Cantidad o Importe Fijo
                                Tbl = Datos.Sel("SELECT CODART, EANART, PV1ART FROM ART WHERE SUBSTRING(EANART,1,7) = '" & Replace(Mid(ArtOri, 1, 7), "'", "''") & "'", "", "", False, False, "", "", False)
                                If Tbl.Tables(0).Rows.Count > 0 Then
                                    ' An "iiiii" pattern makes digits 8–12 divided by 100 the
                                    ' quantity and flags it with Que_Hacer "CANTIDAD ES IMPORTE".
                                    ' A "ppppp" pattern sets the same quantity without the flag.
                                    If Mid(Tbl.Tables(0).Rows(0).Item("EANART"), 8, 5) = "iiiii" Then 'Si ha elegido la cantidad 
                                        Que_Hacer = "CANTIDAD ES IMPORTE"
                                        Cantidad = Valor(Mid(ArtOri, 8, 5)) / 100
                                        CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                                    End If
                                    If Mid(Tbl.Tables(0).Rows(0).Item("EANART"), 8, 5) = "ppppp" Then
                                        Cantidad = Valor(Mid(ArtOri, 8, 5)) / 100
                                        CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                                    End If
                                End If
                            End If


                        End If
                        ' Runs even when an article was already resolved. Two or more articles
                        ' sharing the numeric EAN override that result, and the raw EAN is
                        ' returned with Que_Hacer "BUSCAR EANART".
                        If Par("EANSELEC") = "S" Then 'Me hablan por un tema de rapidez en la salida del ean.

                            If Ean <> "" And IsNumeric(Ean) Then
                                'Miramos si tenemos un ART que contenga el ean que me han devuelto.

                                Tbl = Datos.Sel("SELECT CODART FROM ART WHERE EANART = " & "'" & Replace(Ean, "'", "''") & "'", "", "", False, False, "", "", False)
                                If Tbl.Tables(0).Rows.Count > 1 Then  'Solo entra si encuentra 2 o mas registros
                                    Que_Hacer = "BUSCAR EANART"
                                    Tbl.Dispose()
                                    Tbl = Nothing
                                    Return (Ean)
                                End If
                            End If
                            'HASTA AQUI.
                        End If
                        ' With BUSCODART set, an unresolved code is returned as typed on
                        ' U-PED-PREP, and with "*" appended on every other screen.
                        If CodArt = "" And Not wilcard(ArtOri) And Par("BUSCODART") = "S" Then
                            If Pantalla = "U-PED-PREP" Then
                                Return (ArtOri)

                            Else
                                Return (ArtOri & "*")

                            End If

                        End If

                        ' The "+" prefix is dropped and PRM rows for this Proveedor are filtered
                        ' on SREPRM. Exactly one row gives its ARTPRM; zero or several keep the
                        ' "ELIGE-PRM" result.
                        If CodArt = "ELIGE-PRM" Then
                            If Mid(Ean, 1, 1) = "+" Then
                                Str = Mid(Ean, 2, Len(Ean))
                            Else
                                Str = Ean
                            End If
                            Tbl = Datos.Sel("SELECT ARTPRM FROM PRM WHERE PROPRM = " & Valor(Proveedor) & Construct(Str, "SREPRM", "A", False), "", "", False, False, "", "", False)
                            If Tbl.Tables(0).Rows.Count = 1 Then
                                CodArt = Tbl.Tables(0).Rows(0).Item("ARTPRM")
                            Else
                                CodArt = "ELIGE-PRM"
                            End If
                        End If
                        Return (CodArt)
                    End If
                    ' A 13-digit numeric code is tried as an EANART before the existence check, so
                    ' an EAN that also matches an article code resolves to the EAN's article.
                    If IsNumeric(CodArt) And Len(CodArt) = 13 Then
                        Tbl = Datos.Sel("SELECT CODART FROM ART WHERE EANART = " & "'" & Replace(CodArt, "'", "''") & "'", "", "", True, False, "", "", False)
                        If Tbl.Tables(0).Rows.Count > 0 Then
                            CodArt = Tbl.Tables(0).Rows(0).Item("CODART")
                            Tbl.Dispose()
                            Tbl = Nothing
                            Return (CodArt)
                        End If
                    End If
                    ' For a code that is not an existing article, the fallbacks are tried in
                    ' order: EANART, AEA (which also sets Cantidad from CANAEA), CO1ART, and then
                    ' the "++" or "+" searches. The first match wins.
                    If Not Datos.Existe_Art(CodArt) Then


                        Tbl = Datos.Sel("SELECT CODART FROM ART WHERE EANART = " & "'" & Replace(CodArt, "'", "''") & "'", "", "", True, False, "", "", False)
                        If Tbl.Tables(0).Rows.Count > 0 Then
                            CodArt = Tbl.Tables(0).Rows(0).Item("CODART")
                            Tbl.Dispose()
                            Tbl = Nothing
                            Return (CodArt)
                        End If


                        Tbl = Datos.Sel("SELECT CANAEA, ARTAEA FROM AEA WHERE EANAEA = " & "'" & Replace(CodArt, "'", "''") & "'", "", "", True, False, "", "", False)
                        If Tbl.Tables(0).Rows.Count > 0 Then
                            CodArt = (Tbl.Tables(0).Rows(0).Item("ARTAEA"))
                            Cantidad = Valor(Tbl.Tables(0).Rows(0).Item("CANAEA"))
                            Tbl.Dispose()
                            Tbl = Nothing
                            Return (CodArt)
                        End If
                        Tbl = Datos.Sel("SELECT CODART FROM ART WHERE CO1ART = " & "'" & Replace(CodArt, "'", "''") & "'", "", "", True, False, "", "", False)
                        If Tbl.Tables(0).Rows.Count > 0 Then
                            CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                            Tbl.Dispose()
                            Tbl = Nothing
                            Return (CodArt)
                        End If
                        If Mid(CodArt, 1, 2) = "++" Then
                            ' "++" searches CLN by SRECLN using up to 15 characters after the
                            ' prefix. Quita_and is applied to the Construct output because it
                            ' follows WHERE directly.
                            Tbl = Datos.Sel("SELECT CODART FROM ART WHERE CODART IN ( SELECT ARTCLN FROM CLN WHERE " & Quita_and(Construct(Mid(CodArt, 3, 15), "SRECLN", "A", False)) & ")", "", "", False, False, "", "", False)
                            If Tbl.Tables(0).Rows.Count > 0 Then
                                CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                                Tbl.Dispose()
                                Tbl = Nothing
                                Return (CodArt)
                            End If
                        ElseIf Mid(CodArt, 1, 1) = "+" And Len(CodArt) > 1 Then

                            ' "+" first counts PRM rows for suppliers other than Proveedor. More
                            ' than one row returns "ELIGE-PRM"; otherwise the article is taken
                            ' from PRM across all suppliers.
                            Tbl = Datos.Sel("SELECT * FROM PRM WHERE PROPRM <> " & Valor(Proveedor) & Construct(Mid(CodArt, 2, 15), "SREPRM", "A", False), "", "", False, False, "", "", False)
                            If Tbl.Tables(0).Rows.Count > 1 Then
                                Return ("ELIGE-PRM")
                            Else
                                Tbl = Datos.Sel("SELECT CODART FROM ART WHERE CODART IN ( SELECT ARTPRM FROM PRM WHERE " & Quita_and(Construct(Mid(CodArt, 2, 15), "SREPRM", "A", False)) & ")", "", "", False, False, "", "", False)
                                If Tbl.Tables(0).Rows.Count > 0 Then
                                    CodArt = (Tbl.Tables(0).Rows(0).Item("CODART"))
                                    Tbl.Dispose()
                                    Tbl = Nothing
                                    Return (CodArt)
                                End If
                            End If
                        End If
                    End If
                Else
                    If Not Tbl Is Nothing Then
                        Tbl.Dispose()
                        Tbl = Nothing
                    End If

                    Return (CodArt)
                End If
            End If
        End If
        ' Reached when no branch above returned a value.
        Return ""

    End Function

    ''' <summary>
    ''' Resolves an account key in MAE by following the same pattern as Buscar_Art: a key with a
    ''' real name is kept, a name alone opens a scripted search, and a key alone is looked up.
    ''' </summary>
    Private Function Buscar_Mae(ClvMae As String, NomMae As String, Boton_Mae As String, CampoCod As String, CampoDes As String) As String

        Dim EventoArgs As EventArgs = New EventArgs()
        Dim Tbl As DataSet
        Dim Nombres_Separados() As String

        If ClvMae = "" And NomMae = "" Then Return ("")
        If ClvMae <> "" And NomMae <> "*" And Not Nada(NomMae, False) Then

            Return (ClvMae)
        Else
            Tbl = Nothing
            If ClvMae = "" Then
                If Not wilcard(NomMae) Then
                    If Existe_Texto(CampoDes) Then Texto(CampoDes).Text = ""
                    'the DOWN gets the focus
                    No_Enfoque = True
                    If SqlServer Then
                        Nombres_Separados = Get_Campos_Coma(Replace(Replace(NomMae, "'", "''"), " ", ","))
                        ' Forces the array to reach index 2 so words 1 and 2 can always be read. A
                        ' missing word concatenates as an empty string, which leaves a plain "%%"
                        ' pattern.
                        ReDim Preserve Nombres_Separados(2)
                        ' The filter accepts an account whose name contains the whole text with
                        ' spaces turned into "%". It also accepts a name containing words 2 and 1
                        ' in that order, or one whose CLI records match both words in RZSCLI or
                        ' NOMCLI.
                        Loc_Acciones = "(BOT-HER-BUS)(FUN-ACEPTA-BUS=AND CLVMAE IN (SELECT CLVMAE FROM MAE WHERE NOMMAE LIKE '%" & Replace(Replace(NomMae, "'", "''"), " ", "%") & "%' ) OR ( NOMMAE LIKE '%" & Nombres_Separados(2) & "%" & Nombres_Separados(1) & "%' ) OR ( CLVMAE IN (SELECT CUECLI AS CUE FROM CLI WHERE RZSCLI LIKE '%" & Nombres_Separados(1) & "%' OR NOMCLI LIKE '%" & Nombres_Separados(1) & "%' ) AND CLVMAE IN (SELECT CUECLI AS CUE FROM CLI WHERE RZSCLI LIKE '%" & Nombres_Separados(2) & "%' OR NOMCLI LIKE '%" & Nombres_Separados(2) & "%' )) )(BOT-HER-ACE)"
                    Else
                        ' Without SQL Server the search screen gets only a NOMMAE assignment,
                        ' without word splitting.
                        Loc_Acciones = "(BOT-HER-BUS)(FUN-ASIGNACION=NOMMAE|" & NomMae & ")(BOT-HER-ACE)"
                    End If
                    Boton_Click(Boton(Boton_Mae), EventoArgs)
                End If
            Else
                If Not wilcard(ClvMae) Then
                    ' A 10-digit numeric key is read back from MAE and the stored ClvMae is
                    ' returned.
                    If IsNumeric(ClvMae) And Len(ClvMae) = 10 Then
                        Tbl = Datos.Sel("SELECT ClvMae FROM Mae WHERE CLVMAE = " & "'" & Replace(ClvMae, "'", "''") & "'", "", "", True, False, "", "", False)
                        If Tbl.Tables(0).Rows.Count > 0 Then
                            ClvMae = Tbl.Tables(0).Rows(0).Item("ClvMae")
                            Tbl.Dispose()
                            Tbl = Nothing
                            Return (ClvMae)
                        End If
                    End If
                    ' Wildcard keys and unknown keys fall through to "".
                    If Datos.Existe_Mae(ClvMae) Then
                        If Not Tbl Is Nothing Then
                            Tbl.Dispose()
                            Tbl = Nothing
                        End If
                        Return (ClvMae)
                    End If
                End If
            End If
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Strips one leading "+", then opens M-PRM with a search on SREPRM already filled and
    ''' accepted.
    ''' </summary>
    Private Sub Elige_Prm(Codart As String, Campo As String)

        Dim Str As String

        If Mid(Codart, 1, 1) = "+" Then
            Str = Mid(Codart, 2, Len(Codart))
        Else
            Str = Codart
        End If
        Comm_Pantalla_Acciones = "(BOT-HER-BUS)(FUN-ASIGNACION=SREPRM|" & Str & ")(BOT-HER-ACE)"
        Comm_Pantalla = "M-PRM"
        ' The pipe-separated message carries the calling screen, the target screen, 0, the field
        ' to fill, and ARTPRM as the source column. All three Comm_* values are set before
        ' Abre_Form is called.
        Comm_Envio = Pantalla & "|" & Comm_Pantalla & "|0|" & Campo & "|" & "ARTPRM"
        Abre_Form(Comm_Pantalla, False, False)

    End Sub

    ''' <summary>
    ''' Starts a client list search by name, but only when no client code is present. Asterisks are
    ''' removed from the local copy of the name first.
    ''' </summary>
    Private Sub Buscar_Cli(CodCli As String, NomCli As String, Boton_Cli As String, CampoNomCli As String)
        Dim EventoArgs As EventArgs = New EventArgs()

        NomCli = Replace(NomCli, "*", "")

        If Nada(CodCli, True) And NomCli <> "" Then
            If Existe_Texto(CampoNomCli) Then Texto(CampoNomCli).Text = ""
            'the DOWN gets the focus
            No_Enfoque = True
            Loc_Acciones = "(FUN-BUSCAR-PCL=" & NomCli & ")(FUN-ENFOCA-LIS=)"
            Boton_Click(Boton(Boton_Cli), EventoArgs)
        End If

    End Sub

    ''' <summary>
    ''' Supplier version of the name search used by Buscar_Cli, using the FUN-BUSCAR-PPL action
    ''' instead.
    ''' </summary>
    Public Sub Buscar_Pro(CodPro As String, NomPro As String, Boton_Pro As String, CampoNomPro As String)
        Dim EventoArgs As EventArgs = New EventArgs()

        NomPro = Replace(NomPro, "*", "")

        If Nada(CodPro, True) And NomPro <> "" Then
            If Existe_Texto(CampoNomPro) Then Texto(CampoNomPro).Text = ""
            'the DOWN gets the focus
            No_Enfoque = True
            Loc_Acciones = "(FUN-BUSCAR-PPL=" & NomPro & ")(FUN-ENFOCA-LIS=)"
            Boton_Click(Boton(Boton_Pro), EventoArgs)
        End If

    End Sub

    Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs)

        ' Key values 49–57 and 97–105 match Keys.D1–D9 and NumPad1–NumPad9. These switch tabs, and
        ' every other key goes to the form's normal handler. KeyData also contains modifier bits,
        ' so a keypad digit held with a modifier does not match here.
        If (e.KeyValue >= 49 And e.KeyValue <= 57) Or (e.KeyData >= 97 And e.KeyData <= 105) Then
            Activa_Tab_Tecla(e.KeyValue)
        Else
            FR_MANT_KeyDown(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Evaluates an expression with nested parentheses. Each innermost group is reduced with
    ''' Calcula_Simple and its result put back in place of the group, and the scan restarts until no
    ''' group is left.
    ''' </summary>
    Private Function Calcula(Txt As String) As Double

        Dim Ch As String
        Dim I, J As Short
        Dim Paréntesis As String

        ' With both separators present, the dot is taken as the thousands mark, so "1.234,5"
        ' becomes "1234,5".
        If InStr(Txt, ",") > 0 And InStr(Txt, ".") > 0 Then Txt = Replace(Txt, ".", "") 'El Punto es de miles

Ini_P:
        I = 0
        Paréntesis = ""
        While I <= Len(Txt)
            I = I + 1
            Ch = Mid(Txt, I, 1)
            ' Each "(" resets the buffer and remembers the position before it. At the first ")"
            ' the buffer therefore holds only the innermost group; for example, "2*(3+(1+1))"
            ' reduces to "2*(3+2)" and then to "2*5".
            If Ch = "(" Then
                J = I - 1
                Paréntesis = ""
            End If
            If Ch = ")" Then
                Paréntesis = Calcula_Simple(Paréntesis)
                ' Results in exponent notation are rewritten as plain decimals so the spliced text
                ' can be parsed on the next pass.
                If InStr(Paréntesis, "E") > 0 Then 'Los numeros muy pequeños se pasan a numeros con exponente
                    Paréntesis = Valor(Paréntesis).ToString("#############0.####################")
                End If
                Txt = Trim(Mid(Txt, 1, J) & Paréntesis & Mid(Txt, I + 1, 500))
                GoTo Ini_P
            Else
                If Not (Paréntesis = "" And Ch = "(") Then Paréntesis = Paréntesis & Ch
            End If
        End While

        ' Once no parentheses remain, the flat expression is evaluated directly.
        Return (Calcula_Simple(Txt))

    End Function

End Class
