' Creates manufacturing order headers in CFA and their lines in DF1, either from the current
' user's NECFAB rows or from one article entered by the user. Both routines start with Rarena and
' end with Rnormal. For each header they write, they call Df1_Df2_Carga_Escandallo unless
' parameter DF1DF2 is "X", then Actualiza_Cfa, and this happens only after the DF1 lines are
' saved. Finally they report the first and last order numbers created. The first routine deletes
' each NECFAB row it turns into a line, so a row is consumed only once.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports CrystalDecisions.[Shared]
Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.Braletro2000
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Reporting.WinForms
Imports DataTable = System.Data.DataTable
Imports Meltavia.Datos
Imports Meltavia.Version7

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks the current user's NECFAB rows and asks Yes/No for each, with No as the default
    ''' button. The line counter i carries on from the header being used: a new header starts at 0,
    ''' so its first line is 10, while a reused header with lines up to 30 gets 40. Only headers
    ''' created here go into Ofs_Creadas, so reused headers are not post-processed at the end.
    ''' </summary>
    Public Sub Genera_Ordenes_Segun_NecFab()
        Rarena()
        Dim i, v As Integer
        Dim F1, F3, C As DataRow
        Dim Db3 As String = ""
        Dim Db5 As String = ""
        Dim Excer As String
        Dim Crear_Of As Boolean, Acu As Boolean, DesdeOf As Integer, HastaOf As Integer
        Dim Of_Existe As Boolean = False
        Dim DS1 As DataSet
        Dim Ofs_Creadas As New List(Of DataRow)
        Crear_Of = False

        F1 = Nothing : DesdeOf = 0 : HastaOf = 0
        ' Quotes in the user name are doubled so the literal stays well formed.
        Excer = "SELECT * FROM NECFAB WHERE USUNECFAB = '" & Replace(Glo_Usu, "'", "''") & "'"
        For Each C In Sel(Excer, "", "", False, False, "", "", False).Tables(0).Rows
            If MsgBoxResult.Yes = MsgBox("¿Generar orden de fabricación del Artículo " & Trim(C("ARTNECFAB")) & " : " & Trim(C("DESNECFAB")) & " ?", vbYesNo + vbDefaultButton2) Then
                Of_Existe = False
                ' In this company branch, an open order (ESTCFA not 'X') that already has a DF1
                ' line for the article is reused. Only the first match is examined, and only when
                ' it has no DF3 and no DF5 rows.
                If Empresa("GARDANO") Then               ' Para incluir Lote en las lineas de la Of. if exista a partir del documentro de origen
                    Excer = "SELECT CFA.* FROM CFA INNER JOIN DF1 ON DOCCFA = DOCDF1 AND TIPCFA = TIPDF1 AND NUMCFA = CFADF1 WHERE ESTCFA <> 'X' AND CODDF1 = '" & Replace(C("ARTNECFAB") & "", "'", "''") & "'"
                    DS1 = Sel(Excer, "", "", False, False, "", "", False)
                    If DS1.Tables(0).Rows.Count > 0 Then ' Solo tomo el primer lote, y si no es único dejo las lineas sin lote
                        Db3 = "SELECT COUNT(*) FROM DF3 WHERE DOCDF3 = '" & DS1.Tables(0).Rows(0)("DOCCFA") & "' AND TIPDF3 = '" & DS1.Tables(0).Rows(0)("TIPCFA") & "' AND CFADF3 = '" & DS1.Tables(0).Rows(0)("NUMCFA") & "'"
                        If Sel(Db3, "", "", False, False, "", "", False).Tables(0).Rows(0)(0) = 0 Then
                            Db5 = "SELECT COUNT(*) FROM DF5 WHERE DOCDF5 = '" & DS1.Tables(0).Rows(0)("DOCCFA") & "' AND TIPDF5 = '" & DS1.Tables(0).Rows(0)("TIPCFA") & "' AND CFADF5 = '" & DS1.Tables(0).Rows(0)("NUMCFA") & "'"
                            If Sel(Db5, "", "", False, False, "", "", False).Tables(0).Rows(0)(0) = 0 Then
                                Of_Existe = True
                                F1 = DS1.Tables(0).Rows(0)
                                ' ISNULL returns 0 for an order without lines, so the next line
                                ' number is 10.
                                i = Sel_Parametros("SELECT ISNULL(MAX(LINDF1), 0) FROM DF1 WHERE DOCDF1 = @P0 AND TIPDF1 = @P1 AND CFADF1 = @P2", F1("DOCCFA"), F1("TIPCFA"), F1("NUMCFA")).Tables(0).Rows(0)(0)
                            End If
                        End If
                    End If
                End If
                ' No reusable order was found, so a new header is built and saved before any of
                ' its lines.
                If Not Of_Existe Then
                    F1 = New_row("CFA")
                    F1("DOCCFA") = Par("FABTIPORD")
                    F1("TIPCFA") = "0"
                    F1("NUMCFA") = Contador_Acu(Acu, "", "G", 96, "", "", "", "", "", "", "")
                    F1("ESTCFA") = "P"
                    F1("FECCFA") = Date.Today
                    F1("HORCFA") = Valor_00(Dato_Especial("!HORA", "", "", True, "", "", "", "", 0))
                    ' A CFAALMORI value of "!P-WAL" makes the origin take the WAL parameter, while
                    ' the destination is always WAL.
                    If Par("CFAALMORI") = "!P-WAL" Then
                        F1("ORICFA") = Par("WAL")
                    Else
                        F1("ORICFA") = Par("CFAALMORI")
                    End If
                    F1("DESCFA") = Par("WAL")
                    F1("EMPCFA") = Glo_Usu
                    F1("TXTCFA") = "FABRICACIÓN SEGÚN NECESIDADES"
                    F1("PROCFA") = 999999
                    QuitarNulos(F1, True, False, "")
                    Graba("CFA", F1, "A", "", False, "", "", "", "", "")
                    i = 0
                    ' DesdeOf keeps the first number created and HastaOf the latest; the closing
                    ' message depends on both.
                    If DesdeOf = 0 Then DesdeOf = F1("NUMCFA")
                    HastaOf = F1("NUMCFA")
                    Crear_Of = True
                    Ofs_Creadas.Add(F1)
                    Of_Existe = True
                End If
                ' A partir de una sola linea de necesidades, añadimos todo el escandallo del Artículo
                If C("FABCNECFAB") > 0 Or C("FABPNECFAB") > 0 Then
                    i += 10
                    F3 = New_row("DF1")
                    F3("DOCDF1") = F1("DOCCFA")
                    F3("TIPDF1") = F1("TIPCFA")
                    F3("CFADF1") = F1("NUMCFA")
                    F3("LINDF1") = i
                    F3("FECDF1") = Date.Today
                    F3("CODDF1") = C("ARTNECFAB")
                    F3("DESDF1") = C("DESNECFAB")
                    F3("ALMDF1") = Par("WAL")
                    F3("CANDF1") = C("FABCNECFAB")
                    F3("PESDF1") = C("FABPNECFAB")
                    QuitarNulos(F3, True, False, "")
                    Graba("DF1", F3, "A", "", False, "", "", "", "", "")

                    ' The need is removed only after its DF1 line is saved.
                    Excer = "DELETE FROM NECFAB WHERE CODNECFAB = " & C("CODNECFAB")
                    Sql(Excer, "", False, True)
                End If
            End If
        Next
        ' This runs after the loop so that every line of each new order exists before the
        ' escandallo is loaded and the header is updated.
        If Crear_Of Then
            For Each F1 In Ofs_Creadas
                v = F1("NUMCFA")
                If Par("DF1DF2") <> "X" Then
                    Df1_Df2_Carga_Escandallo(F1("DOCCFA"), F1("TIPCFA"), v, Par("WAL"), F1("CLICFA"), "", 0)
                End If
                Actualiza_Cfa(F1("DOCCFA"), F1("TIPCFA"), v, 0)
            Next
        End If
        ' Both still 0 means no header was created in this run.
        If DesdeOf = 0 And HastaOf = 0 Then
            MsgBox("No se generó ninguna orden de fabricación")
        Else
            MsgBox("Se ha generado desde la orden de fabricación número :" & DesdeOf & " hasta la " & HastaOf)
        End If
        Rnormal()
    End Sub
    ''' <summary>
    ''' Builds exactly one order for ArtCes, storing CliCes as the header's client.
    ''' </summary>
    Public Sub Genera_Ordenes_Segun_Escandallo(ArtCes As String, CliCes As String, TipCes As String)
        Rarena()
        Dim v, i, J As Integer
        Dim F1, ArtMat, F3 As DataRow
        Dim Excer As String
        Dim Acu As Boolean
        Dim Fabricado, NpFabric, Fabricar As Double
        Dim Desde As Integer = 0, Hasta As Integer
        Dim Escandallo As DataSet

        F3 = Nothing
        ' The stock columns are read here for the target-stock calculation further down.
        Excer = "SELECT CODART, DESART, GLOART, ENTART, SALART, PSCART, PSPART FROM ART WHERE CODART = '" & Replace(ArtCes, "'", "''") & "'"
        Escandallo = Sel(Excer, "", "", False, False, "", "", False)
        ' For an unknown article, Rnormal is called before leaving, matching the Rarena at the
        ' start.
        If Escandallo.Tables(0).Rows.Count = 0 Then
            MsgBox("ARTÍCULO " & ArtCes & " NO EXISTE")
            Rnormal()
            Exit Sub
        Else
            ArtMat = Escandallo.Tables(0).Rows(0)
            ' Crea Of
            F1 = New_row("CFA")
            F1("DOCCFA") = Par("FABTIPORD")
            F1("TIPCFA") = "0"
            F1("NUMCFA") = Contador_Acu(Acu, "", "G", 96, "", "", "", "", "", "", "")
            F1("ESTCFA") = "P"
            F1("CLICFA") = CliCes
            F1("FECCFA") = Date.Today
            F1("HORCFA") = Valor_00(Dato_Especial("!HORA", "", "", True, "", "", "", "", 0))
            F1("DF3MODCFA") = "S"
            F1("DF5MODCFA") = "S"
            If Empresa("DRARETO") Then F1("HINCFA") = 99
            If Par("CFAALMORI") = "!P-WAL" Then
                F1("ORICFA") = Par("WAL")
            Else
                F1("ORICFA") = Par("CFAALMORI")
            End If
            F1("DESCFA") = Par("WAL")
            F1("EMPCFA") = Glo_Usu
            F1("TXTCFA") = "Desde escandallo"
            F1("PROCFA") = 999999
            If Empresa("DRARETO") Then
                ' Compares the first two characters as strings: "85..." sets PROCFA to 999998 and
                ' "65..." sets it to 999997; otherwise 999999 stays.
                If Mid(ArtCes, 1, 2) >= "80" And Mid(ArtCes, 1, 2) <= "98" Then F1("PROCFA") = 999998
                If Mid(ArtCes, 1, 2) >= "60" And Mid(ArtCes, 1, 2) <= "79" Then F1("PROCFA") = 999997
            End If
            QuitarNulos(F1, True, False, "")
            If Empresa("DRARETO") Then
                ' The prompt repeats until SECCFA is no longer empty by Nada's test, so cancelling
                ' the box only shows it again.
                Do While Nada(F1("SECCFA"), False)
                    F1("SECCFA") = InputBox("INDIQUE LÍNEA DE FABRICACIÓN" & vbNewLine & Trim(ArtMat("CODART")) & vbNewLine & Trim(ArtMat("DESART")), "LÍNEA DE FABRICACIÓN")
                Loop
            End If
            Graba("CFA", F1, "A", "", False, "", "", "", "", "")
            i = 0
            If Desde = 0 Then Desde = F1("NUMCFA")
            Hasta = F1("NUMCFA")
            v = 1
            ' If the quantity is 0 and a target stock is given, the quantity becomes target minus
            ' (ENTART − SALART + PSPART − PSCART). For example, target 100 with 500, 420, 10 and
            ' 30 gives 100 − 60 = 40. A negative result writes no line.
            Fabricado = Valor(InputBox("CANTIDAD A FABRICAR DE " & ArtMat("CODART")))
            Fabricar = Valor(InputBox("STOCK DESPUÉS DE FABRICACIÓN DE " & ArtMat("CODART")))
            If Fabricar > 0 And Fabricado = 0 Then
                Fabricado = Fabricar - (Escandallo.Tables(0).Rows(0)("ENTART") - Escandallo.Tables(0).Rows(0)("SALART") + Escandallo.Tables(0).Rows(0)("PSPART") - Escandallo.Tables(0).Rows(0)("PSCART"))
            End If
            If Fabricado > 0 Or NpFabric > 0 Then
                i += 10
                F3 = New_row("DF1")
                F3("DOCDF1") = F1("DOCCFA")
                F3("TIPDF1") = F1("TIPCFA")
                F3("CFADF1") = F1("NUMCFA")
                F3("LINDF1") = i
                F3("FECDF1") = Date.Today
                F3("CODDF1") = ArtMat("CODART")
                F3("DESDF1") = ArtMat("DESART")
                F3("ALMDF1") = F1("DESCFA")
                F3("CANDF1") = Fabricado
                F3("PESDF1") = NpFabric
                If Fabricado > 0 And Empresa("DRARETO") Then
                    ' A lot is calculated only in this company branch, only for a positive
                    ' quantity, when GLOART is not "N" and the article has an escandallo.
                    If Cadena(ArtMat("GLOART")) <> "N" Then
                        If Tiene_Escandallo(ArtMat("CODART")) Then
                            ' Calcula lote, con los parámetros fijosLote, Base y Añadido y el Contador de Acumulados
                            F3("LOTDF1") = Calcula_Lote("CFA", "DF2", F1("DOCCFA"), F1("TIPCFA"), F1("NUMCFA"), ArtMat("CODART"), F1("PROCFA"), "", F1("FECCFA"), "", "", "", "", "", "", -1)
                        End If
                    End If
                End If
                QuitarNulos(F3, True, False, "")
                Graba("DF1", F3, "A", "", False, "", "", "", "", "")
            End If

            ' v is set to 1 above and Desde equals Hasta, so this loop runs once, for the order
            ' just created.
            If v Then
                For J = Desde To Hasta
                    If Par("DF1DF2") <> "X" Then
                        ' Unlike the needs routine, which passes WAL, this call passes the
                        ' header's origin warehouse.
                        Df1_Df2_Carga_Escandallo(F1("DOCCFA"), F1("TIPCFA"), J, F1("ORICFA"), F1("CLICFA"), "", 0)
                    End If
                    Actualiza_Cfa(F1("DOCCFA"), F1("TIPCFA"), J, 0)
                    ' Passes Panta a function string made of document, type, number and 1,
                    ' separated by "|".
                    If Empresa("DRARETO") Then Forms(1).Panta.Procesa_Funcion("(FUN-DESDOB-CFA=" & F1("DOCCFA") & "|" & F1("TIPCFA") & "|" & J & "|1)")
                Next
            End If

        End If
        ' The summary message is skipped for this company.
        If Not Empresa("GALLATIA") Then
            If Desde = 0 And Hasta = 0 Then
                MsgBox("Escandallo " & ArtCes & " : No se generó ninguna orden de fabricación")
            Else
                MsgBox("Se ha generado desde la orden de fabricación número :" & Desde & " hasta la " & Hasta)
            End If
        End If
        Rnormal()
    End Sub

End Class
