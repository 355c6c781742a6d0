' Reads counts from the capture file CAP-STO.TXT into the open form. Before reading, it can run an
' external transfer program over a COM port. Each line of the file is split on tabs into an
' article code and a quantity. Recoge_Sto turns each line into a row of the DAP detail grid and
' can merge it into a row that already holds the article. Recoge_Det_Enlace matches each line to a
' pending line of the current document and passes the quantity to the FUN-ENLACE-C-A function.
' Both methods read through file number 1 and delete the capture file only after a full read.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads the capture file into the DAP grid. Each read line ends on one of three paths: merged
    ''' into an existing row, saved as a new row, or skipped. Respuesta remembers the answer to
    ''' "create missing articles" for the rest of the file.
    ''' </summary>
    Private Sub Recoge_Sto()
        Dim Respuesta As String = ""
        Dim CanAF As Double
        Dim CanMF As Double
        Dim NoEncontrado As Boolean
        Dim Nt As Short
        Dim Fila As String
        Dim Campos() As String
        Dim Ls As DataSet
        Dim Lc As String
        Dim Lot As String
        Dim ptr As Short
        Dim RespuestaPt As Short
        Dim Capcom As String

        ' COM port for the transfer program, taken from the CAPCOM parameter; it defaults to 2
        ' when that parameter is blank.
        Capcom = Par("CAPCOM")
        If Nada(Capcom, False) Then
            Capcom = "2"
        End If
        If Not Empresa("MELLENIA") Then
            ' The terminal transfer program runs only when the company is not MELLENIA. Shell
            ' waits for it to exit, so the export file is complete before it is read.
            If Existe_fic(AppDrive & "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive & "\jgplus5\ptcomm3 /exit /comport:" & Capcom & " /ptaddr:A /batch:" & AppDrive & "\wsofys-7\PT600REC.TXT", AppWinStyle.MinimizedNoFocus, True)
            Else
                ' When only ptcomm.exe is present, it is copied to ptcomm3.exe and the user is
                ' asked to retry; nothing is transferred on this call.
                If Existe_fic(AppDrive & "\jgplus5\ptcomm.exe", False) Then
                    FileSystem.FileCopy(AppDrive & "\jgplus5\ptcomm.exe", AppDrive & "\jgplus5\ptcomm3.exe")
                    MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
                End If
            End If
        End If

        ' Keeps waiting for the capture file. The loop ends when the file exists or when the user
        ' answers anything but Yes to the retry prompt.
        Do
            Espera_Archivo(AppDrive & "\WSOFYS-7\CAP-STO.TXT")
        Loop Until Existe_fic(AppDrive & "\WSOFYS-7\CAP-STO.TXT", True) OrElse MsgBoxResult.Yes <> MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?", MsgBoxStyle.YesNo)


        If Existe_fic(AppDrive & "\WSOFYS-7\CAP-STO.TXT", False) Then
            FileSystem.FileOpen(1, AppDrive & "\WSOFYS-7\CAP-STO.TXT", OpenMode.Input)
            Try

            ' Any line being edited in the grid is saved if it is valid, or cancelled otherwise.
            ' This leaves the grid free for the inserts made below.
            If Linea_ok(Gi("DAP")) Then
                If Not Graba_Detalle(Gi("DAP"), True, True) Then
                    Cancela_Detalle(Gi("DAP"), "")
                End If
            Else
                Cancela_Detalle(Gi("DAP"), "")
            End If
            Do Until FileSystem.EOF(1) = True
                Fila = FileSystem.LineInput(1)
                ' A row with no tab is treated as split across two physical lines, so the next
                ' line is appended to it.
                If InStr(Fila, Chr(9)) = 0 AndAlso Not FileSystem.EOF(1) Then Fila = Fila & FileSystem.LineInput(1)
                Fila = Replace(Fila, Chr(14), "")
                Campos = Get_Campos_Tab(Fila)
                Lot = " "
                Lc = ""
                ' With lots enabled and dotted lots allowed, the text after the first dot is the
                ' lot. For example, "A100.L7" gives code "A100" and lot "L7". An empty lot stays a
                ' single space, the same as the default.
                If Par("LOT") = "S" AndAlso Par("LOTPUNT") <> "N" Then
                    ptr = InStr(Campos(1), ".")
                    If ptr > 0 Then
                        Lot = Trim(Mid(Campos(1), ptr + 1, 20))
                        Campos(1) = Trim(Mid(Campos(1), 1, ptr - 1))
                        If Lot = "" Then Lot = " "
                    End If
                End If
                Traduce_Codigo_Articulo(Campos(1), "", Lot, Lc, CanAF, CanMF, 0, 1)
                Ls = Get_Art_Codigos(NoEncontrado, Campos(1), 0, "*", False, 0)
                ' The first missing code that is not blank asks whether to create articles; the
                ' same answer is reused for later codes. A blank code seen before any answer
                ' leaves Respuesta empty, so that line is skipped.
                If NoEncontrado Then
                    MsgBox("AVISO: Código de artículo en blanco o no encontrado" & vbCrLf & "Artículo:" & Campos(1))
                    If Campos(1) <> "" And Respuesta = "" Then
                        If MsgBoxResult.Yes = MsgBox("¿Desea crear los artículos que no existan?", MsgBoxStyle.YesNo) Then
                            Respuesta = "S"
                        Else
                            Respuesta = "N"
                        End If
                    End If
                    If Respuesta = "S" Then
                        Dim dr As DataRow = New_row("ART")
                        dr = Valores_Defecto_Fic(dr)
                        dr("CODART") = Campos(1)
                        ' A code made of 13 numeric characters is also stored as the EAN. For
                        ' example, "8412345678901" fills both CODART and EANART.
                        If IsNumeric(Campos(1)) And Len(Campos(1)) = 13 Then
                            dr("EANART") = Campos(1)
                        End If
                        QuitarNulos(dr, True, False, "")
                        Graba("ART", dr, "A", "", False, "", "", "", "", "")
                        Crea_Pal(dr("CODART"), Cadena(dr("DESART")), "", "", "", "")
                        ' The article is looked up again so the new row supplies its CODART to the
                        ' code below.
                        Ls = Get_Art_Codigos(NoEncontrado, Campos(1), 0, "*", False, 0)
                    Else
                        GoTo sigue
                    End If
                End If
                ' When the lookup returns no rows, CODDAP is set to "-". No grid line is inserted,
                ' and the method still goes on to the lot, quantity and save steps below.
                If Ls.Tables(0).Rows.Count = 0 Then
                    If Not Nada(Campos(1), False) Then
                        MsgBox("AVISO: Código de artículo en blanco o no encontrado" & vbCrLf & "Artículo:" & Campos(1))
                    End If
                    Texto("CODDAP").Text = "-"
                Else
                    Inserta_Linea(Gi("DAP"))
                    ' Pumps window messages until the inserted line makes CODDAP editable, so the
                    ' fields are not written too early.
                    Do While Texto("CODDAP").ReadOnly : Application.DoEvents() : Loop
                    ' Compares every existing grid row with the looked-up article code. Each
                    ' matching row either takes the quantity or, if the user declines, is passed
                    ' over.
                    For Nt = 0 To GridDs(Gi("DAP")).Tables(0).Rows.Count - 1
                        If Cadena(GridDs(Gi("DAP")).Tables(0).Rows(Nt)("CODDAP")) = Ls.Tables(0).Rows(0)("CODART") Then
                            ' For these two companies, quantities are always added to an existing
                            ' row without asking.
                            If Empresa("RIERA") Or Empresa("PEPITO") Then
                                RespuestaPt = MsgBoxResult.Yes
                            Else
                                RespuestaPt = MsgBox("AVISO: Artículo " & Trim(Cadena(GridDs(Gi("DAP")).Tables(0).Rows(Nt)("CODDAP"))) & " - " & Trim(Cadena(GridDs(Gi("DAP")).Tables(0).Rows(Nt)("DESDAP"))) & " con cantidad " & Cadena(GridDs(Gi("DAP")).Tables(0).Rows(Nt)("CANACTDAP")) & " ya existía y la nueva línea tiene cantidad " & Campos(2) & vbCr & "¿Desea acumular la línea a la anterior?", MsgBoxStyle.YesNo)
                            End If
                            If RespuestaPt = MsgBoxResult.Yes Then
                                ' Before the old row is edited, the line just inserted is
                                ' cancelled if its code is still empty, or saved otherwise.
                                If Nada(Texto("CODDAP").Text, False) Then
                                    Cancela_Detalle(Gi("DAP"), "")
                                Else
                                    If Not Graba_Detalle(Gi("DAP"), True, True) Then
                                        Cancela_Detalle(Gi("DAP"), "")
                                    End If
                                End If
                                Grid(Gi("DAP")).CurrentRowIndex = Nt
                                Edita_linea(Gi("DAP"))
                                ' When SRECAP reads STOCK the quantity goes to CANDAP, otherwise
                                ' to CANACTDAP. The dot becomes a comma first, so "2.5" reaches
                                ' Valor_00 as "2,5".
                                If Texto("SRECAP").Text = "STOCK" Then
                                    Texto("CANDAP").Text = Texto("CANDAP").Text + Valor_00(Replace(Campos(2), ".", ","))
                                Else
                                    Texto("CANACTDAP").Text = Texto("CANACTDAP").Text + Valor_00(Replace(Campos(2), ".", ","))
                                End If
                                If Not Graba_Detalle(Gi("DAP"), True, True) Then
                                    Cancela_Detalle(Gi("DAP"), "")
                                End If
                                ' Jumps past the new-line steps, so only the first row the user
                                ' accepts receives the quantity.
                                GoTo sigue
                            End If
                        End If
                    Next
                    ' No row was accepted, so the inserted line takes the article's code.
                    Texto("CODDAP").Text = Ls.Tables(0).Rows(0)("CODART")
                End If
                If Par("LOT") = "S" Then
                    ' The lot is written only when the form has a LOTDAP field. WLOT is then set
                    ' to MAN.
                    If Existe_Texto("LOTDAP") Then
                        Texto("LOTDAP").Text = Lot
                        Texto("WLOT").Text = "MAN"
                    End If
                End If
                If Texto("SRECAP").Text = "STOCK" Then
                    Texto("CANDAP").Text = Valor_00(Replace(Campos(2), ".", ","))
                Else
                    Texto("CANACTDAP").Text = Valor_00(Replace(Campos(2), ".", ","))
                End If
                If Not Graba_Detalle(Gi("DAP"), True, True) Then
                    Cancela_Detalle(Gi("DAP"), "")
                End If
' Target for lines that are skipped or merged, so each one falls through to the next read.
sigue:

            Loop
            Finally
            ' The file is closed even when an error is raised. The Kill below is reached only
            ' after the loop finishes without error, so a failed read leaves the file in place.
            FileSystem.FileClose(1)
            End Try
            Kill(AppDrive & "\WSOFYS-7\CAP-STO.TXT")
        End If
        Ls = Nothing
    End Sub

    ''' <summary>
    ''' Applies captured quantities to the open document Ddc by passing each one to the
    ''' FUN-ENLACE-C-A function. The ST0 parameter caption is forced to N while this runs.
    ''' </summary>
    Private Sub Recoge_Det_Enlace(ByVal Ddc As String)
        Dim st0 As String
        Dim Fila As String
        Dim Eor As String
        Dim NomFic As String
        Dim FicC_C As String
        Dim Ls As DataSet
        Dim NumCialc As Double
        Dim Campos() As String
        Dim IdDdc As String
        Dim IdCdc As String
        Dim LinDdc As String
        Dim La1 As DataSet
        Dim Lc1 As DataSet
        Dim cn As Short
        Dim cnn As Short
        Dim Ctipo As String
        Dim NumDoc As String
        Dim Capcom As String
        Dim Lot As String
        Dim Lc As String
        Dim CanAF As Double
        Dim CanMF As Double
        Dim NoEncontrado As Boolean

        st0 = Par("ST0")
        ' The ST0 caption is set to N here. It is put back from st0 at the end of the method, and
        ' in the Catch before the error is re-raised.
        Par_Tab.Columns("ST0").Caption = "N"
        Capcom = Par("CAPCOM")
        If Nada(Capcom, False) Then
            Capcom = "2"
        End If
        ' This transfer step uses the opposite company test from Recoge_Sto.
        If Empresa("MELLENIA") Then
            If Existe_fic(AppDrive & "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive & "\jgplus5\ptcomm3 /exit /comport:" & Capcom & " /ptaddr:A /batch:" & AppDrive & "\wsofys-7\PT600REC.TXT", AppWinStyle.MinimizedNoFocus, True)
            Else
                If Existe_fic(AppDrive & "\jgplus5\ptcomm.exe", False) Then
                    FileSystem.FileCopy(AppDrive & "\jgplus5\ptcomm.exe", AppDrive & "\jgplus5\ptcomm3.exe")
                    MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
                End If
            End If
        End If

        Do
            Espera_Archivo(AppDrive & "\WSOFYS-7\CAP-STO.TXT")
        Loop Until Existe_fic(AppDrive & "\WSOFYS-7\CAP-STO.TXT", True) OrElse MsgBoxResult.Yes <> MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?", MsgBoxStyle.YesNo)

        Eor = Set_Eor(Ddc)
        NomFic = Set_Fic_Cab(Ddc, Eor)
        ' Set_Eor's result picks the party column and the number prefix. "E" gives CLI and CDC;
        ' any other value gives PRO and CDP.
        If Eor = "E" Then
            Ctipo = "CLI"
            NumDoc = "CDC"
        Else
            Ctipo = "PRO"
            NumDoc = "CDP"
        End If
        ' Saves the grids before the source lines are read back from the database.
        Graba_Grids("")

        If Existe_fic(AppDrive & "\WSOFYS-7\CAP-STO.TXT", False) Then
            NumCialc = 0
            IdDdc = Nom_Fic3(NomFic)
            ' FUN-PROXIMODOC names the next document type after this one. Its header table is then
            ' searched for a document in state P for the same customer or supplier, dated today.
            FicC_C = Procesa_Funcion("(FUN-PROXIMODOC=" & IdDdc & ")")
            IdCdc = Set_Fic_Cab(FicC_C, Eor)
            Ls = Sel("SELECT * FROM " & IdCdc & " WHERE EST" & IdCdc & " = 'P' AND " & Ctipo & IdCdc & " = " & Num_Sql(Texto(Ctipo & NomFic).Text) & Construct(Date.Today, "FEC" & IdCdc, "F", False), "", "", False, False, "", "", False)
            If Ls.Tables(0).Rows.Count > 0 Then
                ' If the user accepts, NumCialc takes that document's number. Otherwise it stays
                ' 0.
                If MsgBoxResult.Yes = MsgBox("¿Desea añadir las líneas al documento creado hoy número " & Ls.Tables(0).Rows(0)("NUM" & IdCdc) & "?", MsgBoxStyle.YesNo) Then
                    NumCialc = Ls.Tables(0).Rows(0)("NUM" & IdCdc)
                End If
            End If
            FileSystem.FileOpen(1, AppDrive & "\WSOFYS-7\CAP-STO.TXT", OpenMode.Input)
            Try

            Do Until FileSystem.EOF(1) = True
                Fila = FileSystem.LineInput(1)
                If InStr(Fila, Chr(9)) = 0 AndAlso Not FileSystem.EOF(1) Then Fila = Fila & FileSystem.LineInput(1)
                Fila = Replace(Fila, Chr(14), "")
                Campos = Get_Campos_Tab(Fila)
                Lot = " "
                Lc = ""
                If Par("LOT") = "S" AndAlso Par("LOTPUNT") <> "N" Then
                    cnn = InStr(Campos(1), ".")
                    If cnn > 0 Then
                        Lot = Trim(Mid(Campos(1), cnn + 1, 20))
                        Campos(1) = Trim(Mid(Campos(1), 1, cnn - 1))
                        If Lot = "" Then Lot = " "
                    End If
                End If
                Traduce_Codigo_Articulo(Campos(1), "", Lot, Lc, CanAF, CanMF, 0, 1)
                Lc1 = Get_Art_Codigos(NoEncontrado, Campos(1), 0, "*", False, 0)
                If Not NoEncontrado Then
                    ' Selects this document's lines for the article where CAN is still greater
                    ' than CA1. Single quotes are doubled inside each text literal. Only the first
                    ' row returned is used.
                    La1 = Sel("SELECT * FROM " & Ddc & " WHERE DOC" & Ddc & " = '" & Replace(Texto("DOC" & NomFic).Text, "'", "''") & "' AND TIP" & Ddc & " = '" & Replace(Texto("TIP" & NomFic).Text, "'", "''") & "' AND " & NumDoc & Ddc & " = " & Num_Sql(Texto("NUM" & NomFic).Text) & " AND COD" & Ddc & " = '" & Replace(Cadena(Lc1.Tables(0).Rows(0)("CODART")), "'", "''") & "' AND CAN" & Ddc & " > CA1" & Ddc, "", "", False, False, "", "", False)
                    If La1.Tables(0).Rows.Count > 0 Then
                        ' Opens for editing the grid row whose line number matches the selected
                        ' line.
                        For cn = 0 To GridDs(Gi(Ddc)).Tables(0).Rows.Count - 1
                            If GridDs(Gi(Ddc)).Tables(0).Rows(cn)("LIN" & Ddc) = La1.Tables(0).Rows(0)("LIN" & Ddc) Then
                                Grid(Gi(Ddc)).CurrentRowIndex = cn
                                Edita_linea(Gi(Ddc))
                            End If
                        Next
                        ' With lots enabled, the lot (and Lc when it is not empty) is written to
                        ' the selected line and saved directly with Graba.
                        If Par("LOT") = "S" Then
                            La1.Tables(0).Rows(0)("LOT" & Ddc) = Lot
                            Texto("WLOT").Text = "MAN"
                            If Lc <> "" Then
                                La1.Tables(0).Rows(0)("CA2" & Ddc) = Lc
                            End If
                            Graba(Ddc, La1.Tables(0).Rows(0), "", "", False, "", "", "", "", "")
                        End If
                        LinDdc = La1.Tables(0).Rows(0)("LIN" & Ddc)
                        ' The pipe-separated argument carries the source document, the line
                        ' number, the converted quantity and NumCialc.
                        Procesa_Funcion("(FUN-ENLACE-C-A=" & NomFic & "|" & Texto("DOC" & NomFic).Text & "|" & Texto("TIP" & NomFic).Text & "|???|" & FicC_C & "|" & Texto("TIP" & NomFic).Text & "|" & Texto("NUM" & NomFic).Text & "|" & Texto("NUM" & NomFic).Text & "||||||||||||||" & Eor & "||||N||" & Date.Today & "|" & LinDdc & "|" & Valor_00(Replace(Campos(2), ".", ",")) & "|" & NumCialc & "|A|0||)")
                        ' NumCialc is read back from VA2, so the next lines in the file pass that
                        ' number to FUN-ENLACE-C-A.
                        NumCialc = Texto("VA2" & NomFic).Text
                    End If
                Else
                    ' Articles that are not found are only reported. Found articles with no
                    ' pending line are skipped without a message.
                    MsgBox("AVISO: Código de artículo en blanco o no encontrado." & vbCrLf & "Artículo:" & Campos(1))
                End If
            Loop
            Catch
            Par_Tab.Columns("ST0").Caption = st0
            Throw
            Finally
            FileSystem.FileClose(1)
            End Try
            Kill(AppDrive & "\WSOFYS-7\CAP-STO.TXT")
            ' Adds a new line to the document grid after the import.
            Inserta_Linea(Gi(Ddc))
        End If
        Ls = Nothing
        La1 = Nothing
        Lc1 = Nothing
        Par_Tab.Columns("ST0").Caption = st0
    End Sub

    ''' <summary>
    ''' Turns form text into a number literal for SQL. Val reads the leading number and Str adds a
    ''' sign space, which Trim removes. For example, "12abc" gives "12" and "" gives "0".
    ''' </summary>
    Private Function Num_Sql(ByVal Valor As String) As String
        Return Str(Val(Valor)).Trim()
    End Function

End Class
