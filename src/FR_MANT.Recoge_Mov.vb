' Two import routines for the maintenance form. Recoge_Mov can first run a capture program, then
' reads a tab-separated capture file and turns each usable line into a saved detail line between
' the origin and destination warehouses, deleting the file afterwards. Recoge_Fichero_Xls_CLA
' loads a spreadsheet and renames its columns through two comma-separated parameter lists. It then
' fills one CLA record per row, either loaded by its CODCLA or matched to an existing record
' through range conditions, and saves it. Both routines work through the same form and data
' helpers in a fixed order: fill fields or row, save, then move on.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Forms

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Every imported line repeats the same sequence: fill the CODDMO, AORDMO, ADEDMO, CANDMO and
    ''' LOTDMO fields, call Graba_Detalle, call Cancela_Detalle if saving fails, then call
    ''' Inserta_Linea.
    ''' </summary>
    Private Sub Recoge_Mov()
        Dim Lin_Cap As String, Key_Tec As String
        Dim Campos() As String
        Dim Lote_Mod As String, Forzada As Boolean
        Dim i As Short, Cod_Art As String, Ds_Art As DataSet

        ' Both warehouses are checked once here. Every captured line copies these two fields, so
        ' one bad warehouse would spoil every line.
        If Not Datos.Existe_Alm(Texto("AORDMO").Text) Then
            MsgBox("Debe existir el almacén origen")
            Exit Sub
        End If
        If Not Datos.Existe_Alm(Texto("ADEDMO").Text) Then
            MsgBox("Debe existir el almacén destino")
            Exit Sub
        End If

        ' Lote_Mod first holds the COM port number for ptcomm3, which is "2" when the CAPCOM
        ' parameter is empty. Inside the loop it is reused for each line's lot code.
        Lote_Mod = Par("CAPCOM")
        If Nada(Lote_Mod, False) Then Lote_Mod = "2"
        If Not Empresa("MELLENIA") Then
            ' Shell is called with Wait set to True, so the capture program finishes writing its
            ' output before the file is read. When only ptcomm.exe exists, it is copied to
            ' ptcomm3.exe and nothing is run this time, but the code still goes on to wait for the
            ' capture file.
            If Existe_fic(AppDrive & "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive & "\jgplus5\ptcomm3 /exit /comport:" & Lote_Mod & " /ptaddr:A /batch:" & AppDrive + "\wsofys-7\PT600REC.TXT", AppWinStyle.MinimizedNoFocus, True)
            ElseIf Existe_fic(AppDrive & "\jgplus5\ptcomm.exe", False) Then
                FileCopy(AppDrive & "\jgplus5\ptcomm.exe", AppDrive & "\jgplus5\ptcomm3.exe")
                MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
            End If
        End If
repetir_captura:
        ' If the file is still missing after the wait, the user can retry. Answering No falls
        ' through to the next check, which then skips the import.
        Espera_Archivo(AppDrive + "\WSOFYS-7\CAP-STO.TXT")
        If Not Existe_fic(AppDrive + "\WSOFYS-7\CAP-STO.TXT", True) Then
            If MsgBoxResult.Yes = MsgBox(Datos.Datos_Catalogo_Usuario() + " ¿Desea reintentar?", MsgBoxStyle.YesNo) Then GoTo repetir_captura
        End If

        If Existe_fic(AppDrive + "\WSOFYS-7\CAP-STO.TXT", False) Then
            ' The file is opened as file number 1. Finally closes it even when a line fails, but
            ' an exception skips the Kill below, so the file stays in place for a later run.
            FileOpen(1, AppDrive + "\WSOFYS-7\CAP-STO.TXT", OpenMode.Input)
            Try
            ' A blank current line gets "-" and goes through the same save-or-cancel-then-insert
            ' sequence as each captured line before the loop starts.
            If Nada(Texto("CODDMO").Text, False) Then
                Texto("CODDMO").Text = "-"
                If Not Graba_Detalle(Gi("DMO"), True, True) Then
                    Cancela_Detalle(Gi("DMO"), "")
                End If
                Inserta_Linea(Gi("DMO"))
            End If

            Do Until EOF(1)

                Lin_Cap = LineInput(1)
                ' A line without a tab is joined to the next line, but only once. For example,
                ' "1234" followed by "\t5" becomes "1234\t5".
                If InStr(Lin_Cap, Chr(9)) = 0 AndAlso Not EOF(1) Then
                    Lin_Cap = Lin_Cap & LineInput(1)
                End If
                'Elimina el primer caracter introducido por el posible código de lecturatal hecho por el ptcomm.exe
                Lin_Cap = Replace(Lin_Cap, Chr(14), "")

                ' The item code is read from Campos(1) and the quantity from Campos(2).
                Campos = Get_Campos_Tab(Lin_Cap)
                ' The lot is reset to a single space for each line, so a line without a lot writes
                ' " " into LOTDMO.
                Lote_Mod = " "
                ' When lots are enabled and LOTPUNT is not "N", the code is split at the first
                ' dot. "ABC.L12" gives code "ABC" and lot "L12", with the lot taken from at most
                ' 20 characters. "ABC." leaves the lot as " ".
                If Par("LOT") = "S" And Par("LOTPUNT") <> "N" Then
                    i = InStr(Campos(1), ".")
                    If i > 0 Then
                        Lote_Mod = Trim(Mid(Campos(1), i + 1, 20))
                        Campos(1) = Trim(Mid(Campos(1), 1, i - 1))
                        If Lote_Mod = "" Then Lote_Mod = " "
                    End If
                End If
                Ds_Art = Datos.Get_Art_Codigos(Forzada, Campos(1), 0, "*", False, 0)
                ' A line is imported only if Forzada is false after the lookup, the code is not
                ' blank and a quantity field exists. Any other line is skipped without a message.
                If Not Forzada And Not Nada(Campos(1), False) And UBound(Campos) >= 2 Then
                    Ds_Art = Datos.Get_Art_Codigos(Forzada, Campos(1), 0, "*", False, 0)
                    ' An unknown code is stored as "-". Otherwise the CODART of the first matching
                    ' row is used.
                    If Ds_Art.Tables(0).Rows.Count = 0 Then
                        Texto("CODDMO").Text = "-"
                    Else
                        Texto("CODDMO").Text = Ds_Art.Tables(0).Rows(0)("CODART")
                    End If
                    Texto("AORDMO").Text = Valor_00(Texto("AORDMO").Text)
                    Texto("ADEDMO").Text = Valor_00(Texto("ADEDMO").Text)
                    ' The decimal point is turned into a comma before Valor_00, so "2.5" is passed
                    ' on as "2,5".
                    Texto("CANDMO").Text = Valor_00(Replace(Campos(2), ".", ","))

                    If Par("LOT") = "S" Then
                        If Existe_Texto("LOTDMO") Then Texto("LOTDMO").Text = Lote_Mod
                    End If

                    If Not Graba_Detalle(Gi("DMO"), True, True) Then
                        Cancela_Detalle(Gi("DMO"), "")
                    End If
                    Inserta_Linea(Gi("DMO"))
                End If
            Loop
            Finally
                FileClose(1)
            End Try
            ' The file is deleted only after every line has been processed, so the next run does
            ' not read the same capture again.
            Kill(AppDrive & "\WSOFYS-7\CAP-STO.TXT")

        End If

    End Sub


    ''' <summary>
    ''' Passing "N" for Actualizar leaves any CLA record found by code or by range untouched and
    ''' skips that row.
    ''' </summary>
    Sub Recoge_Fichero_Xls_CLA(Fichero As String, Actualizar As String)
        Dim Ds As DataSet, Ds2 As DataSet, Dr As DataRow, Dr_cla As DataRow = Nothing
        Dim Columnas() As String, CamCla() As String, i As Short, j As Short, Veces As Short
        Dim cuenta As Short, key As String, Ini As Boolean, Tb As String

        Rarena()
        Ds = Datos_Access.Excel_Ds(Fichero, "", True)

        ' EXCELCLA1 lists the spreadsheet header names and EXCELCLA2 the CLA column names in the
        ' same positions. Position 0 is skipped here and in the field loop. A dot in a configured
        ' name is compared as "#", so "P.NETO" matches the header "P#NETO".
        CamCla = Get_Campos_Coma(Par("EXCELCLA1"))
        Columnas = Get_Campos_Coma(Par("EXCELCLA2"))

        For i = 0 To Ds.Tables(0).Columns.Count - 1
            For j = 1 To UBound(Columnas)
                If UCase(Ds.Tables(0).Columns(i).ColumnName) = Replace(UCase(CamCla(j)), ".", "#") Then
                    Ds.Tables(0).Columns(i).ColumnName = Columnas(j)
                End If
            Next j
        Next i

        ' The '!b' marker in SUICLA is cleared before the company check, so it is cleared even
        ' when the import is refused.
        Datos.Sql("UPDATE CLA SET SUICLA = '' WHERE SUICLA = '!b'", "", False, True)

        If Empresa("FENVILIA") Or Empresa("TARIFAS") Then
            MsgBox("Opción no habilitada en FENVILIA o TARIFAS")
            Rnormal()
            Exit Sub
        End If

        Datos.Sel("SELECT * FROM CLA WHERE 1=0", "", "", False, False, "", "", False)

        cuenta = 0
        Veces = 0
        ' Ds is reassigned inside the loop, but For Each took its row collection once at the
        ' start, so the spreadsheet rows are still the ones being iterated.
        For Each Dr In Ds.Tables(0).Rows
            Veces = Veces + 1
            Titulo_Pantalla("### Fila " & Veces & " ###")
            Application.DoEvents()
            ' A sheet without a MODIFICADO column has all its rows processed. Otherwise only rows
            ' marked "S" are processed.
            If Dr.Table.Columns.IndexOf("MODIFICADO") = -1 OrElse Cadena(Dr("MODIFICADO")) = "S" Then

                Version7.QuitarNulos(Dr, True, False, "")

                Ini = True
                Dr_cla = Nothing

                If Dr.Table.Columns.IndexOf("CODCLA") <> -1 AndAlso Not Nada(Dr("CODCLA"), True) Then
                    Ds = Datos.Sel("SELECT * FROM CLA WHERE CODCLA=" & Valor(Dr("CODCLA")), "", "", False, False, "", "", False)
                    If Ds.Tables(0).Rows.Count > 0 Then
                        If Actualizar = "N" Then
                            Continue For
                        End If
                        Dr_cla = Ds.Tables(0).Rows(0)
                    End If
                End If

                ' A new record starts with wide from/to bounds, for example prices 0 to 9999999
                ' and articles "-" to "ZZZZZZZZZZZZZZZ". A range the sheet does not supply
                ' therefore stays open.
                If Dr_cla Is Nothing Then
                    Dr_cla = Datos.New_row("CLA")
                    Dr_cla("PRICLA") = 0
                    Dr_cla("PRFCLA") = 9999999
                    Dr_cla("ARICLA") = "-"
                    Dr_cla("ARFCLA") = "ZZZZZZZZZZZZZZZ"
                    Dr_cla("FAICLA") = 0
                    Dr_cla("FAFCLA") = 9999
                    Dr_cla("CLICLA") = 0
                    Dr_cla("CLFCLA") = 9999999
                    Dr_cla("CAICLA") = -99999999
                    Dr_cla("CAFCLA") = 99999999
                    Dr_cla("CPICLA") = "0"
                    Dr_cla("CPFCLA") = "zzzzzzzz"
                    Dr_cla("SUICLA") = ""
                    Dr_cla("SUFCLA") = "ZZZZZZZZZZ"
                    Dr_cla("ENV1CLA") = "N"
                    Dr_cla("ENV2CLA") = "N"
                    Dr_cla("CPAICLA") = ""
                    Dr_cla("CPAFCLA") = "ZZ"
                    Dr_cla("ALICLA") = 0
                    Dr_cla("ALFCLA") = 9999999
                    Version7.QuitarNulos(Dr_cla, True, False, "")
                End If

                ' Ini stays True only when every mapped value in the row is blank. That marks the
                ' row as empty for the stop rule below.
                For i = 1 To UBound(CamCla)
                    If Dr_cla.Table.Columns.IndexOf(Columnas(i)) <> -1 Then
                        If Dr_cla(Columnas(i)).GetType() = System.Type.GetType("System.DateTime") Then
                            If IsDate(Dr(Columnas(i))) Then
                                Dr_cla(Columnas(i)) = Dr(Columnas(i))
                                If Not Nada(Dr_cla(Columnas(i)), False) Then
                                    Ini = False
                                End If
                            End If
                        ElseIf Dr_cla.Table.Columns.IndexOf(Columnas(i)) <> -1 AndAlso Dr.Table.Columns.IndexOf(Columnas(i)) <> -1 Then
                            If Not Nada(Dr(Columnas(i)), False) Then
                                ' Tipo_Dato_Campo selects the conversion. "N" uses Valor, "F"
                                ' copies only valid dates, and anything else is stored as text
                                ' through Cadena.
                                Tb = Version7.Tipo_Dato_Campo(Columnas(i))
                                Select Case Tb
                                    Case "N"
                                        Dr_cla(Columnas(i)) = Valor(Dr(Columnas(i)))
                                        If Not Nada(Dr(Columnas(i)), True) Then
                                            Ini = False
                                        End If
                                    Case "F"
                                        If IsDate(Dr(Columnas(i))) Then
                                            Dr_cla(Columnas(i)) = Dr(Columnas(i))
                                        End If
                                        If Not Nada(Dr(Columnas(i)), False) Then
                                            Ini = False
                                        End If

                                    Case Else
                                        Dr_cla(Columnas(i)) = Cadena(Dr(Columnas(i)))
                                        If Not Nada(Dr(Columnas(i)), False) Then
                                            Ini = False
                                        End If

                                End Select
                            End If
                        Else
                            MsgBox("AVISO: Configuración incorrecta de parámetros EXCELCLA* o en fichero " + Fichero + Chr(10) + _
                                   "La columna " + CamCla(i) + " debe existir")
                            Rnormal()
                            Exit Sub
                        End If
                    End If

                    ' When the sheet gives only the start of a client, article or postcode range,
                    ' the end is set to the same value. CLICLA 500 without CLFCLA becomes 500 to
                    ' 500.
                    If Columnas(i) = "CLICLA" AndAlso Dr.Table.Columns.IndexOf("CLFCLA") = -1 Then
                        Dr_cla("CLFCLA") = Dr_cla("CLICLA")
                    End If

                    If Columnas(i) = "ARICLA" AndAlso Dr.Table.Columns.IndexOf("ARFCLA") = -1 Then
                        Dr_cla("ARFCLA") = Dr_cla("ARICLA")
                    End If
                    If Columnas(i) = "CPICLA" AndAlso Dr.Table.Columns.IndexOf("CPFCLA") = -1 Then
                        Dr_cla("CPFCLA") = Dr_cla("CPICLA")
                    End If
                Next i

                ' A quantity range of 0 to 0 is widened back to the full default range.
                If Dr_cla("CAICLA") = 0 And Dr_cla("CAFCLA") = 0 Then
                    Dr_cla("CAICLA") = -99999999
                    Dr_cla("CAFCLA") = 99999999
                End If

                ' Empty rows are counted and the count is reset by any non-empty row. Forty-nine
                ' empty rows in a row are skipped, and the fiftieth ends the loop.
                If Ini Then
                    cuenta = cuenta + 1
                    If cuenta < 50 Then Continue For
                    Exit For
                End If

                cuenta = 0
                ' With a CODCLA in the sheet, the loaded or new record is saved directly with flag
                ' "S", and no range lookup is done.
                If Dr.Table.Columns.IndexOf("CODCLA") <> -1 AndAlso Not Nada(Dr("CODCLA"), True) Then
                    Datos.Graba("CLA", Dr_cla, "S", "", False, "", "", "", "", "")
                Else
                    ' Without a CODCLA, key collects article, client and date conditions used to
                    ' find an existing record with the same ranges. Each condition starts with AND
                    ' and has its single quotes doubled, and Quita_and is applied before the key
                    ' goes into the WHERE.
                    key = ""
                    If Dr.Table.Columns.IndexOf("ARICLA") <> -1 Then
                        key = key + " AND ARICLA <= '" & Replace(Dr_cla("ARICLA") & "", "'", "''") & "'"
                    Else
                        key = key + " AND ARICLA <= '" & Replace(Dr_cla("ARFCLA") & "", "'", "''") & "'"
                    End If
                    If Not (Dr.Table.Columns.IndexOf("ARICLA") = -1) Or Not (Dr.Table.Columns.IndexOf("ARFCLA") = -1) Then
                        If Dr.Table.Columns.IndexOf("ARFCLA") <> -1 Then
                            key = key + " AND ARFCLA >= '" & Replace(Dr_cla("ARFCLA") & "", "'", "''") & "'"
                        Else
                            If Dr.Table.Columns.IndexOf("ARICLA") <> -1 Then
                                key = key + " AND ARFCLA >= '" & Replace(Dr("ARICLA") & "", "'", "''") & "'"
                            Else
                                key = key + " AND ARFCLA >= '" & Replace(Dr_cla("ARFCLA") & "", "'", "''") & "'"
                            End If
                        End If
                    End If

                    If Dr.Table.Columns.IndexOf("CLICLA") <> -1 Then
                        key = key + " AND CLICLA <= '" & Replace(Dr_cla("CLICLA") & "", "'", "''") & "'"
                    Else
                        key = key + " AND CLICLA <= '" & Replace(Dr_cla("CLICLA") & "", "'", "''") & "'"
                    End If
                    ' Without a CLFCLA column, the upper client condition uses the row's CLICLA
                    ' when it is not blank, and otherwise the record's own CLFCLA.
                    If Not (Dr.Table.Columns.IndexOf("CLICLA") = -1) Or Not (Dr.Table.Columns.IndexOf("CLFCLA") = -1) Then
                        If Dr.Table.Columns.IndexOf("CLFCLA") <> -1 Then
                            key = key + " AND CLFCLA >= '" & Replace(Dr_cla("CLFCLA") & "", "'", "''") & "'"
                        Else
                            Ini = False
                            If Dr.Table.Columns.IndexOf("CLICLA") <> -1 AndAlso Not Nada(Dr("CLICLA"), True) Then
                                Ini = True
                                key = key + " AND CLFCLA >= '" & Replace(Dr_cla("CLICLA") & "", "'", "''") & "'"
                            End If
                            If Not Ini Then
                                key = key + " AND CLFCLA >= '" & Replace(Dr_cla("CLFCLA") & "", "'", "''") & "'"
                            End If
                        End If
                    End If

                    Ini = False
                    ' A valid start date in the sheet must match exactly. Otherwise the stored
                    ' start must not be later than the record's value.
                    If Dr.Table.Columns.IndexOf("FEICLA") <> -1 AndAlso IsDate(Dr("FEICLA")) Then
                        Ini = True
                        key = key + " AND FEICLA = '" & Replace(Dr_cla("FEICLA") & "", "'", "''") & "'"
                    End If
                    If Not Ini Then
                        key = key + " AND FEICLA <= '" & Replace(Dr_cla("FEICLA") & "", "'", "''") & "'"
                    End If

                    Ini = False
                    ' A valid end date in the sheet must match exactly. Without an FEFCLA column
                    ' but with a start date, the stored end must reach that start. Otherwise it
                    ' must reach the record's own end.
                    If Dr.Table.Columns.IndexOf("FEFCLA") <> -1 Then
                        If IsDate(Dr("FEFCLA")) Then
                            Ini = True
                            key = key + " AND FEFCLA = '" & Replace(Dr_cla("FEFCLA") & "", "'", "''") & "'"
                        End If
                    ElseIf Dr.Table.Columns.IndexOf("FEICLA") <> -1 AndAlso Not Nada(Dr("FEICLA"), True) Then
                        Ini = True
                        key = key + " AND FEFCLA >= '" & Replace(Dr_cla("FEICLA") & "", "'", "''") & "'"
                    End If
                    If Not Ini Then
                        key = key + " AND FEFCLA >= '" & Replace(Dr_cla("FEFCLA") & "", "'", "''") & "'"
                    End If

                    Ini = True
                    ' And binds tighter than Or, so the row is skipped when both article bounds
                    ' are blank or when both client bounds are blank.
                    If Nada(Dr_cla("ARICLA"), False) And Nada(Dr_cla("ARFCLA"), False) Or Nada(Dr_cla("CLICLA"), True) And Nada(Dr_cla("CLFCLA"), True) Then Ini = False
                    If Ini Then
                        Version7.QuitarNulos(Dr_cla, True, False, "")
                        key = Quita_and(key)
                        Ds2 = Datos.Sel("SELECT CODCLA FROM CLA WHERE " & key, "", "", False, False, "", "", False)
                        ' A match reuses its CODCLA. With no match, the new code is the current
                        ' maximum plus 1. OBSCLA is stamped with the user, the date and the file
                        ' name in both cases.
                        If Ds2.Tables(0).Rows.Count > 0 Then
                            If Actualizar = "N" Then
                                Continue For
                            End If
                            Dr_cla("CODCLA") = Ds2.Tables(0).Rows(0)("CODCLA")
                            Dr_cla("OBSCLA") = Glo_Usu + " - " + Glo_Hoy + " " + Fichero
                        Else
                            Dr_cla("CODCLA") = 1 + Datos.Max_Campo("CLA", "CODCLA", "", "")
                            Dr_cla("OBSCLA") = Glo_Usu + " - " + Glo_Hoy + " " + Fichero
                        End If

                        ' The record is saved only when the net price or one of the three
                        ' discounts is non-zero. A net of 0.01 passes this test and is then stored
                        ' as 0. That lets a record with zero net and no discounts be saved.
                        If Not (Dr_cla("NETCLA") = 0 And Dr_cla("DT1CLA") = 0 And Dr_cla("DT2CLA") = 0 And Dr_cla("DT3CLA") = 0) Then
                            If Dr_cla("NETCLA") = 0.01 Then
                                Dr_cla("NETCLA") = 0
                            End If
                            Dr_cla("CPICLA") = Cadena(Dr_cla("CPICLA"))
                            Dr_cla("CPFCLA") = Cadena(Dr_cla("CPFCLA"))
                            ' Blank postcode bounds get the defaults "0" and "zzzzzzzz".
                            If Nada(Dr_cla("CPICLA"), False) Then Dr_cla("CPICLA") = "0"
                            If Nada(Dr_cla("CPFCLA"), False) Then Dr_cla("CPFCLA") = "zzzzzzzz"

                            If Dr_cla("CPICLA") = Dr_cla("CPFCLA") And Dr_cla("CPICLA") = "0" Then
                                Dr_cla("CPICLA") = "0"
                                Dr_cla("CPFCLA") = "zzzzzzzz"
                            End If
                            ' A warehouse range of 0 to 0 is stored as 0 to 9999.
                            If Dr_cla("ALICLA") = 0 And Dr_cla("ALFCLA") = 0 Then
                                Dr_cla("ALFCLA") = 9999
                            End If
                            Datos.Graba("CLA", Dr_cla, "", "", False, "", "", "", "", "")
                        End If

                    End If

                End If

            End If
        Next Dr

        Ds = Nothing

        ' Rnormal is called here at the end and before each Exit Sub, matching the Rarena call at
        ' the start.
        MsgBox("Proceso finalizado")
        Rnormal()
    End Sub

End Class
