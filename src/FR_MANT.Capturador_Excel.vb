' Reads the code and quantity records that a capture device leaves in CAP-STO.TXT under the
' WSOFYS-7 folder, and either exports them to an Excel sheet or loads them as lines of the form's
' DEN detail grid. Both methods work in the same order. They pick a COM port, may run an external
' transfer program, and wait for the text file, letting the user retry. They then read the file
' line by line and delete it. The file is opened on channel 1 and closed in a Finally block, so it
' is released before Kill runs.
Imports Meltavia.Datos
Imports Meltavia.Comun_Publico
Partial Public Class FR_MANT
    Inherits Form

    ''' <summary>
    ''' Builds a new workbook with a CODIGO/VALOR header row and adds one row per usable record. It
    ''' saves the workbook as CAPTURADOR.XLS under Glo_Path, reopens it in the same Excel instance
    ''' and makes Excel visible.
    ''' </summary>
    Private Sub Capturador_Excel()
        Dim vCampos() As String
        Dim Capturador As String
        Dim CapturadorTip, ArchInput, CapCom As String
        CapCom = Par("CAPCOM")
        ' An empty or non-numeric port setting falls back to port 2, so the command line below
        ' always gets a number.
        If Nada(CapCom, False) OrElse Not IsNumeric(CapCom) Then CapCom = "2"

        ArchInput = Glo_Path + "CAPTURADOR.XLS"

        Dim cAppExcel As Microsoft.Office.Interop.Excel.Application
        Dim cLibro As Microsoft.Office.Interop.Excel.Workbook
        Dim cHoja As Microsoft.Office.Interop.Excel.Worksheet
        Dim fila As Integer

        ' Abre una nueva instancia Excel y crea un nuevo libro.
        cAppExcel = New Microsoft.Office.Interop.Excel.Application
        cLibro = cAppExcel.Workbooks.Add()
        cHoja = cLibro.ActiveSheet
        ' fila holds the last written row, so the header goes in row 1 and data starts at row 2.
        fila = 0
        fila = fila + 1
        cAppExcel.Cells(fila, 1) = "CODIGO"
        cAppExcel.Cells(fila, 2) = "VALOR"


        CapturadorTip = Par("CAPTIP")

        ' Shell waits for the transfer program to finish. If ptcomm3 is missing but ptcomm exists,
        ' it is copied to ptcomm3 and the user is told to retry, and this run goes on without a
        ' transfer.
        If (CapturadorTip = "1") AndAlso Not Empresa("MELLENIA") Then
            If Existe_fic(AppDrive + "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive + "\jgplus5\ptcomm3 /exit /comport:" + CapCom + " /ptaddr:A /batch:" + AppDrive + "\wsofys-7\PT600REC.TXT", vbMinimizedNoFocus, True)
            Else
                If Existe_fic(AppDrive + "\jgplus5\ptcomm.exe", False) Then
                    FileCopy(AppDrive + "\jgplus5\ptcomm.exe", AppDrive + "\jgplus5\ptcomm3.exe")
                    MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
                End If
            End If
        End If
        If CapturadorTip = "2" Then
            Shell(AppDrive + "\Archivos de programa\Metrologic Instruments\Scanpal 2\IR Utilities\IR_Read", vbMinimizedNoFocus, True)
        End If

        ' If the user answers anything but Yes while the file is still missing, the loop ends
        ' without it. The reading block is then skipped, and a sheet with only the header is
        ' saved.
        Do
            Espera_Archivo(AppDrive + "\WSOFYS-7\CAP-STO.TXT")
            If Existe_fic(AppDrive + "\WSOFYS-7\CAP-STO.TXT", True) Then
                Exit Do
            End If
        Loop Until vbYes <> MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?", vbYesNo)

        ' vCampos starts with one element, so its UBound is 0. A CAPTIP other than 1, 2 or PRUEBAS
        ' never replaces it, and no data rows are written.
        ReDim vCampos(0)
        If Existe_fic(AppDrive + "\WSOFYS-7\CAP-STO.TXT", False) Then
            FileOpen(1, AppDrive + "\WSOFYS-7\CAP-STO.TXT", OpenMode.Input)
            Try
            Do While Not EOF(1)
                Capturador = LineInput(1)
                ' A record with no tab is taken as split across two lines and is joined with the
                ' line that follows, when there is one.
                If InStr(Capturador, vbTab) = 0 AndAlso Not EOF(1) Then Capturador = Capturador & LineInput(1)
                ' Strips every Chr(14) character before the record is split.
                Capturador = Replace(Capturador, Chr(14), "")

                If CapturadorTip = "1" Then vCampos = Get_Campos_Tab(Capturador)
                If CapturadorTip = "2" Then vCampos = Get_Campos_Coma(Capturador)
                If CapturadorTip = "PRUEBAS" Then vCampos = Get_Campos_Tab(Capturador)
                ' Field 1 becomes the code and field 2 the value, so a record needs at least three
                ' fields, and field 0 is ignored. The sheet gets field 2 as raw text, e.g. "3.5".
                If UBound(vCampos) >= 2 Then
                    Valor_00(Replace(vCampos(2), ".", ","))
                    fila = fila + 1
                    cAppExcel.Cells(fila, 1) = vCampos(1)
                    cAppExcel.Cells(fila, 2) = vCampos(2)
                End If
            Loop
            Finally
                FileClose(1)
            End Try
            Kill(AppDrive + "\WSOFYS-7\CAP-STO.TXT")
        End If
        cLibro.SaveAs(ArchInput)
        cAppExcel.Workbooks.Open(ArchInput)
        cAppExcel.Visible = True
        Return

    End Sub

    ''' <summary>
    ''' Saves the grids and the current detail row, then turns each record into a saved line of the
    ''' DEN grid. An empty line is inserted at the end.
    ''' </summary>
    Private Sub Recoge_Entrega()
        Dim vCampos() As String
        Dim Capturador As String
        Dim CapCom As String
        Dim Qg, Qi As Double
        Dim Bultis, charpos As Short
        Dim Rs1 As System.Data.DataSet
        Dim LotIni, Lot, VALART As String
        Dim t As Boolean

        LotIni = ""
        Lot = ""
        VALART = ""

        CapCom = Par("CAPCOM")
        If Nada(CapCom, False) OrElse Not IsNumeric(CapCom) Then CapCom = "2"

        ' Here the transfer program runs only when Empresa returns True, the opposite of the check
        ' in Capturador_Excel.
        If Empresa("MELLENIA") Then
            If Existe_fic(AppDrive + "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive + "\jgplus5\ptcomm3 /exit /comport:" + CapCom + " /ptaddr:A /batch:" + AppDrive + "\wsofys-7\PT600REC.TXT", vbMinimizedNoFocus, True)
            Else
                If Existe_fic(AppDrive + "\jgplus5\ptcomm.exe", False) Then
                    FileCopy(AppDrive + "\jgplus5\ptcomm.exe", AppDrive + "\jgplus5\ptcomm3.exe")
                    MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
                End If
            End If

        End If

        Do
            Espera_Archivo(AppDrive + "\WSOFYS-7\CAP-STO.TXT")
            If Existe_fic(AppDrive + "\WSOFYS-7\CAP-STO.TXT", True) Then
                Exit Do
            End If
        Loop Until vbYes <> MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?", vbYesNo)


        ' The grids are saved even when no capture file arrived.
        Graba_Grids("")

        If Existe_fic(AppDrive + "\WSOFYS-7\CAP-STO.TXT", False) Then
            FileOpen(1, AppDrive + "\WSOFYS-7\CAP-STO.TXT", OpenMode.Input)
            Try
            If Not Graba_Detalle(Gi("DEN"), True, True) Then
                Cancela_Detalle(Gi("DEN"), "")
            End If
            Do While Not EOF(1)
                Capturador = LineInput(1)
                If InStr(Capturador, vbTab) = 0 AndAlso Not EOF(1) Then Capturador = Capturador & LineInput(1)
                Capturador = Replace(Capturador, Chr(14), "")
                vCampos = Get_Campos_Tab(Capturador)
                If UBound(vCampos) >= 2 Then
                    Qi = Valor_00(Replace(vCampos(2), ".", ","))
                    ' A non-zero quantity resets Bultis, Lot, VALART and LotIni. A zero quantity
                    ' keeps the values left by the previous record.
                    If Qi <> 0 Then
                        Bultis = 1
                        Lot = " "
                        VALART = ""
                        LotIni = ""
                    End If
                    ' With lots enabled, the code is split at its first dot: "ABC.12" gives code
                    ' "ABC" and lot "12". "ABC." gives lot " ", because a blank lot is stored as
                    ' one space.
                    If Par("LOT") = "S" Then
                        If Par("LOTPUNT") <> "N" Then
                            charpos = InStr(vCampos(1), ".")
                            If (charpos > 0) Then
                                Lot = CStr(Trim(Mid(vCampos(1), charpos + 1, 20)))
                                vCampos(1) = CStr(Trim(Mid(vCampos(1), 1, charpos - 1)))
                                If Lot = "" Then Lot = " "
                            End If

                        End If
                    End If


                    ' Without Glo_Tallas, the code goes through Traduce_Codigo_Articulo with the
                    ' lot, value, quantities and Bultis, and is then looked up with
                    ' Get_Art_Codigos.
                    If Not Glo_Tallas Then
                        Traduce_Codigo_Articulo(vCampos(1), LotIni, Lot, VALART, Qi, Qg, 0, Bultis)
                        Rs1 = Get_Art_Codigos(t, vCampos(1), 0, "*", False, 0)

                        ' And binds tighter than Or. A record is accepted when t is False and the
                        ' code is not blank, or when the code is empty and the quantity is zero.
                        ' Anything else only shows a warning.
                        If (Not t And Not Nada(vCampos(1), False)) And UBound(vCampos) >= 2 Or (vCampos(1) = "" And Qi = 0) Then
                            If Not t Then
                                Inserta_Linea(Me.Gi("DEN"))
                                ' Pumps messages until the newly inserted line's ARTDEN box
                                ' becomes editable.
                                Do While Texto("ARTDEN").ReadOnly
                                    Application.DoEvents()
                                Loop
                                ' The article code and description come from the first row of Rs1,
                                ' not from the scanned text.
                                Texto("ARTDEN").Text = Rs1.Tables(0).Rows(0).Item("CODART")
                                Texto("DESDEN").Text = Rs1.Tables(0).Rows(0).Item("DESART")
                                Texto("CANDEN").Text = Qi

                            End If

                            If Par("LOT") = "S" Then
                                If Existe_Texto("LOTDEN") Then
                                    Texto("LOTDEN").Text = Lot
                                    Texto("WLOT").Text = "MAN"
                                End If
                            End If

                            ' A non-blank VALART left by Traduce_Codigo_Articulo is written into
                            ' CA2DEN.
                            If Not Nada(VALART, False) Then Texto("CA2DEN").Text = VALART
                            ' A line that Graba_Detalle reports as not saved is cancelled.
                            If Not Graba_Detalle(Gi("DEN"), True, True) Then
                                Cancela_Detalle(Gi("DEN"), "")
                            End If
                        Else
                            MsgBox("AVISO: Código de artículo en blanco o no encontrado" + vbCrLf + "Artículo:" + vCampos(1), vbOKOnly)
                        End If

                    Else
                        ' With Glo_Tallas, the scanned code is written as it is, with no lookup
                        ' and no lot, and the quantity is parsed again.
                        Inserta_Linea(Me.Gi("DEN"))
                        Do While Texto("ARTDEN").ReadOnly = True
                            Application.DoEvents()
                        Loop
                        Texto("ARTDEN").Text = vCampos(1)
                        Qi = Valor_00(Replace(vCampos(2), ".", ","))
                        Texto("CANDEN").Text = Qi
                        If Not Graba_Detalle(Gi("DEN"), True, True) Then
                            Cancela_Detalle(Gi("DEN"), "")
                        End If

                    End If
                End If
            Loop
            Finally
                FileClose(1)
            End Try
            Kill(AppDrive + "\WSOFYS-7\CAP-STO.TXT")
        End If

        ' Leaves a new empty line at the end of the grid after loading.
        Inserta_Linea(Me.Gi("DEN"))

    End Sub

End Class
