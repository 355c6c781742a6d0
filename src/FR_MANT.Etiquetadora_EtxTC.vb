Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    Sub Etiquetadora_EtxTC(ByVal Campo_Etiqueta As String, ByVal Etiqueta_Fija As String, ByVal Cli As String, ByVal Die As String)
        Dim Liq As String
        Dim Con As String
        Dim Dr As DataRow
        Dim Ds, Ds_PVP As DataSet
        Dim Edita_EAN13_Modelo As String
        Dim q As Long
        Dim Pri As Boolean
        Dim Campos As String
        Dim Fichero_Etiqueta As String
        Dim Fichero_Salida As String
        Dim Comando As String
        Dim Campos_Modelos As Short
        Dim Campos_Color As Short
        Dim Campos_Nt_Tal As Short
        Dim c1 As Short
        Dim Precio As Double

        ' Only an answer of exactly "S" reads each EAN13 from the model's stored EANnn columns.
        ' Any other answer, including an empty string from Cancel, generates the code from the
        ' model or alternate code, the colour and the size index.
        Edita_EAN13_Modelo = InputBox("¿Desea usar los EAN13 del modelo?", "EAN13 del modelo", "N")

        Campos = Par("ETIQTYC")

        Campos_Modelos = 0
        Campos_Color = 0
        Campos_Nt_Tal = 0

        ' Counts the letters M, C and T in the ETIQTYC parameter to get minimum widths for the
        ' model, colour and size-name fields. For example, "MMMMCCCTT" gives widths 4, 3 and 2.
        For i As Integer = 1 To Len(Campos)
            Select Case Mid(Campos, i, 1)
                Case "M"
                    Campos_Modelos = Campos_Modelos + 1
                Case "C"
                    Campos_Color = Campos_Color + 1
                Case "T"
                    Campos_Nt_Tal = Campos_Nt_Tal + 1
            End Select
        Next

        Fichero_Salida = WsofysPath & "\ETIQTC.TXT"

        ' Errors are ignored only for the delete, which fails when no earlier output exists. The
        ' Output open below then starts an empty file.
        On Error Resume Next
        Kill(Fichero_Salida)
        On Error GoTo 0

        Err.Clear()

        FileOpen(2, Fichero_Salida, OpenMode.Output)

        ' Pri is true until the first label block has been written. After that, templates outside
        ' ZEBRA paths keep only their PRINT, BARCODE, TEXT and CLS lines, so other setup lines
        ' appear once, at the top of the file.
        Pri = True

        ' The empty TALLA, NTTAL and EAN13 columns and the zero CAN column give each row slots for
        ' the per-size values that the template fields read later.
        Con = "SELECT '' AS TALLA, '' AS NTTAL, '' AS EAN13, 0 AS CAN ,EAN01MODE, EAN02MODE, EAN03MODE, EAN04MODE, EAN05MODE, EAN06MODE, EAN07MODE, EAN08MODE, EAN09MODE, EAN10MODE ,EAN11MODE, EAN12MODE, EAN13MODE, EAN14MODE, EAN15MODE, EAN16MODE, EAN17MODE, EAN18MODE, EAN19MODE, EAN20MODE "
        Con = Con & ", ETXTC.*, *, ETCAR1MODE, ETCOM1MODE, ETCOM2MODE, ETCOM3MODE  "
        Con = Con & "FROM ETXTC INNER JOIN MODE ON MODETXTC = CODMODE INNER JOIN TAL ON TALMODE = CODTAL  "
        Ds = Datos.Sel(Con)
        For Each Dr In Ds.Tables(0).Rows
            QuitarNulos(Dr)
            ' A fixed label file overrides the per-row column named by Campo_Etiqueta.
            If Not Nada(Etiqueta_Fija) Then
                Fichero_Etiqueta = Glo_Path & "ETIQUETAS\" & Etiqueta_Fija
            Else
                Fichero_Etiqueta = Glo_Path & "ETIQUETAS\" & Dr(Campo_Etiqueta)
            End If

            ' When a row's template file is missing, a warning is shown and the whole row is
            ' skipped, so nothing is written for it.
            If Not Existe_fic(Fichero_Etiqueta) Then
                MsgBox("AVISO: Modelo " & Dr!MODETXTC & " no existe el formato de etiqueta " & vbCrLf & "Fichero:" & Fichero_Etiqueta & vbCrLf & "Campo de base de datos: " & Campo_Etiqueta)
                GoTo Siguiente
            End If
            ' Writes one label block for each size whose quantity is nonzero. The index is
            ' formatted to two digits, so c1 = 3 reads C03ETXTC, NT03TAL and EAN03MODE.
            For c1 = 1 To Max_Tallas
                If Dr("C" & Format(c1, "00") & "ETXTC") <> 0 Then
                    Dr("TALLA") = c1
                    Dr("NTTAL") = Dr("NT" & Format(c1, "00") & "TAL")
                    Dr("CAN") = Dr("C" & Format(c1, "00") & "ETXTC")
                    ' MODEANMODE, when it is filled, replaces the model code as the base for
                    ' generated EAN13 codes.
                    If Not Nada(Dr("MODEANMODE")) Then
                        Liq = Dr("MODEANMODE")
                    Else
                        Liq = Dr("MODETXTC")
                    End If

                    If Edita_EAN13_Modelo = "S" Then
                        Dr("EAN13") = Dr("EAN" & Format(c1, "00") & "MODE")
                    Else
                        Dr("EAN13") = Genera_Ean13_TYC(Liq, Dr("COLETXTC"), c1)
                    End If
                    '
                    ' Campos del modelo
                    '
                    Dr("MODETXTC") = Cadena(Dr("MODETXTC"))
                    ' Left-pads the model code with spaces up to Campos_Modelos. With a width of
                    ' 5, "123" becomes "  123", and longer values are left unchanged.
                    If Len(Dr("MODETXTC")) < Campos_Modelos Then
                        Dr("MODETXTC") = Replace(Space(Campos_Modelos - Len(Dr("MODETXTC"))), "0", " ") & Dr("MODETXTC")
                    End If

                    '
                    ' Campos de los colores
                    '
                    Dr("COLETXTC") = Cadena(Dr("COLETXTC"))
                    If Len(Dr("COLETXTC")) < Campos_Color Then
                        Dr("COLETXTC") = Replace(Space(Campos_Color - Len(Dr("COLETXTC"))), "0", " ") & Dr("COLETXTC")
                    End If

                    '
                    ' Campos de los nt_tal
                    '
                    Dr("NTTAL") = Cadena(Dr("NTTAL"))
                    If Len(Dr("NTTAL")) < Campos_Nt_Tal Then
                        Dr("NTTAL") = Replace(Space(Campos_Nt_Tal - Len(Dr("NTTAL"))), "0", " ") & Dr("NTTAL")
                    End If

                    ' Traduce_Campos reads the current row through these shared values, so they
                    ' must be set before the template lines are translated.
                    From_Etiquetadora = True
                    Fila_Comun = Dr
                    ' The template is reread for every printed size, so a row with three sizes
                    ' writes three blocks.
                    FileOpen(1, Fichero_Etiqueta, OpenMode.Input)
                    While Not EOF(1)
                        Comando = LineInput(1)
                        If Not Pri Then
                            ' Templates whose path contains "ZEBRA" are copied in full for every
                            ' label.
                            If InStr(Fichero_Etiqueta, "ZEBRA") <= 0 And Not (InStr(Comando, "PRINT") > 0 Or InStr(Comando, "BARCODE") > 0 Or InStr(Comando, "TEXT") > 0 Or InStr(Comando, "CLS") > 0) Then
                                Comando = ""
                            End If
                        End If
                        '
                        ' Precios
                        '
                        If InStr(Comando, "!D-PVP") > 0 Then
                            ' The price is queried only when the line holds the !D-PVP marker. The
                            ' query passes the current model and colour values with single quotes
                            ' doubled, plus the size index, Cli, Die and Glo_Hoy.
                            Ds_PVP = Datos.Sel("SELECT DBO.FN_PRECIO_TYC('" & Replace(Cadena(Dr("MODETXTC")), "'", "''") & "', '" & Replace(Cadena(Dr("COLETXTC")), "'", "''") & "', " & c1 & ", " & Cli & ", " & Die & ",'" & Glo_Hoy & "')")
                            ' Nulls in the single result row are cleared before its first column
                            ' is read as a Double.
                            QuitarNulos(Ds_PVP.Tables(0).Rows(0))
                            Precio = Ds_PVP.Tables(0).Rows(0).Item(0)
                            Comando = Replace(Comando, "!D-PVP", mk_edit("2", Valor(Precio), True))
                        End If
                        Comando = Traduce_Campos(Comando)
                        ' Lines that were blanked by the filter above, or that translate to
                        ' nothing, are not written.
                        If Not Nada(Comando) Then
                            PrintLine(2, Comando)
                        End If
                    End While
                    FileClose(1)
                    Pri = False
                End If
            Next
Siguiente:
        Next
        ' The output file is closed before it is shown or sent, so the external command sees its
        ' full content.
        FileClose(2)
        ' Resets the shared state that was set for Traduce_Campos during the loop.
        Edita_Numeros_Ds_Comun = False
        Fila_Comun = Nothing
        MsgBox("Prepare la impresora y pinche en aceptar para imprimir el fichero " & vbCrLf & vbCrLf & Fichero_Salida)
        ' In development mode the file opens in Notepad. Otherwise an IMPETIBAT command runs with
        ' the file path appended, and its window is shown only when the command contains NOTEPAD.
        ' With no such command, one of two batch files runs, chosen by whether the path contains
        ' "ETIQE".
        If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
            Shell("NOTEPAD " & Fichero_Salida, AppWinStyle.MaximizedFocus)
        ElseIf Par("IMPETIBAT") <> "" Then
            Comando = Traduce_Parametros(Par("IMPETIBAT"))
            If InStr(Comando, "NOTEPAD") > 0 Then
                Shell(Comando & " " & Fichero_Salida, AppWinStyle.MaximizedFocus)
            Else
                Shell(Comando & " " & Fichero_Salida, AppWinStyle.Hide)
            End If
        Else
            If InStr(Fichero_Salida, "ETIQE") > 0 Then
                Shell(AppDrive & "\WSOFYS-7\IMPRIME2.BAT " & Fichero_Salida, AppWinStyle.Hide)
            Else
                Shell(AppDrive & "\WSOFYS-7\IMPRIME.BAT " & Fichero_Salida, AppWinStyle.Hide)
            End If
        End If

        q = FileLen(Fichero_Salida)
    End Sub
End Class
