' Keeps the maintenance form's list-control text boxes, window title, document lines and generated
' Word files in step with the database. LisCtr_Enable flips the read-only state of the list boxes,
' and Titulo_Pantalla builds Me.Text, which Me_Text_TextChanged copies into a label on version 11
' forms. Crea_Total_Servicios_Velleza adds one summary row to DFP for a document.
' Crea_Documento_Word loads a header row and DRC line rows, keeps the header in the shared
' Fila_Comun, and copies a template character by character into a new .DOC. While copying it
' replaces @@ placeholders with field values and ### blocks with Procesa_Funcion results.
' Fila_Comun is set back to Nothing before each normal return.
Imports System.Data.SqlClient

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' LisCtr_Enable reads Grid from index 1 to Tot_Grids, so element 0 is never read there.
    ''' </summary>
    Private Grid() As MiDataGrid : Private Tot_Grids As Short
    ''' <summary>
    ''' EstFrm is passed to Version11 to pick version-specific title handling. Hay_Lista decides
    ''' whether the single LISCTR box exists to be toggled.
    ''' </summary>
    Public EstFrm As String : Private Hay_Lista As Boolean

    ''' <summary>
    ''' Sets ReadOnly to Not Enable on LISCTR and on one box per grid, named "LISCTR_" plus the
    ''' grid's Nombre. For example, Enable=False with two grids locks three boxes, or two if
    ''' Hay_Lista is False.
    ''' </summary>
    Private Sub LisCtr_Enable(ByVal Enable As Boolean)
        Dim G As Short

        ' Screens whose Pantalla starts with "U-BALPC" keep their boxes as they are.
        If Mid(Pantalla, 1, 7) = "U-BALPC" Then Exit Sub

        If Hay_Lista Then Texto("LISCTR").ReadOnly = Not Enable

        ' With Tot_Grids at 0 the loop does not run, and only LISCTR can change.
        For G = 1 To Tot_Grids
            Texto("LISCTR_" & Grid(G).Nombre).ReadOnly = Not Enable
        Next
    End Sub
    ''' <summary>
    ''' Reads Me.Text when the event fires, so the label shows whatever title Titulo_Pantalla last
    ''' set.
    ''' </summary>
    Private Sub Me_Text_TextChanged(sender As Object, e As EventArgs)
        ' Version 11 forms also show the title in LblMenBraletro1.
        If Version11(EstFrm) Then
            LblMenBraletro1.Text = Me.Text
        End If
    End Sub
    ''' <summary>
    ''' Writes one DFP row at position Linea for document Doc/Tip/Num and saves it with Datos.Graba.
    ''' A nonzero FijoAnt gives a fixed-amount row. Zero gives a services row whose quantity is
    ''' summed from the document's own lines.
    ''' </summary>
    Public Sub Crea_Total_Servicios_Velleza(Doc As String, Tip As String, Num As String, FijoAnt As Double, PorceAnt As Double, Comision As Double, Linea As Integer)

        Dim Sta_ArtXX As String, Fila_Dfp As DataRow, Des_LC4 As String

        ' Builds the IN list for LC4ART. A commission of 0.15 matches 0 or 0.15, so articles with
        ' a null LC4ART (turned into 0 by ISNULL) count with that group. Any other value, for
        ' example 0.2, matches only itself.
        If Comision = 0.15 Then Des_LC4 = "(0,0.15)" Else Des_LC4 = "(" & Valor_Str(Comision) & ")"

        ' Quotes in Doc and Tip are doubled, and Num goes through Valor and Valor_Str. Rows
        ' already described as 'TOTAL SERVICIOS' are left out so an earlier total is not added
        ' into the new one. ISNULL(SUM,0) gives 0 when no line matches.
        Sta_ArtXX = "SELECT ISNULL(SUM(CANDFP),0) FROM DFP INNER JOIN ART ON CODDFP = CODART WHERE DOCDFP = '" & Replace(Doc, "'", "''") & "' AND TIPDFP = '" & Replace(Tip, "'", "''") & "' AND CDPDFP = " & Valor_Str(Valor(Num)) & " AND ISNULL(LC4ART,0) IN " & Des_LC4 & " AND DESDFP <> 'TOTAL SERVICIOS'"

        Fila_Dfp = Datos.New_row("DFP")
        Fila_Dfp("DOCDFP") = Doc
        Fila_Dfp("TIPDFP") = Tip
        Fila_Dfp("CDPDFP") = Num
        Fila_Dfp("LINDFP") = Linea
        Fila_Dfp("CODDFP") = "1"
        Fila_Dfp("ALMDFP") = 0

        ' FijoAnt is a Double used as a condition, so any nonzero amount takes this branch and
        ' only 0 takes the services branch.
        If FijoAnt Then

            ' Returns without saving the new row, so a fixed amount with any commission other than
            ' 0.15 adds nothing to DFP.
            If Comision <> 0.15 Then Exit Sub

            Fila_Dfp("DESDFP") = "TOTAL FIJO"
            Fila_Dfp("CANDFP") = 1
            Fila_Dfp("PREDFP") = FijoAnt
            Fila_Dfp("DT1DFP") = 0

        Else

            Fila_Dfp("DESDFP") = "TOTAL SERVICIOS"
            ' The summing query runs only here, in the services branch.
            Fila_Dfp("CANDFP") = Datos.Sel(Sta_ArtXX, "", "", False, False, "", "", False).Tables(0).Rows(0).Item(0)
            Fila_Dfp("PREDFP") = Comision
            ' The discount is the complement of PorceAnt. For example, PorceAnt 40 stores DT1DFP
            ' 60.
            Fila_Dfp("DT1DFP") = 100 - PorceAnt
        End If

        ' Must come after both branches, because Total_Linea is given the row once quantity, price
        ' and discount are set.
        Fila_Dfp("TOTDFP") = Total_Linea(Fila_Dfp, "DFP", 2)
        QuitarNulos(Fila_Dfp, True, False, "")
        Datos.Graba("DFP", Fila_Dfp, "", "", False, "", "", "", "", "")

    End Sub
    ''' <summary>
    ''' Works out the output folder and file name, then fills the template. In document mode the
    ''' header is the CRC document joined with client, contact, payment, agent and delivery address,
    ''' and the DRC lines feed the repeated placeholders. Otherwise Cop_Art picks a client (CLI),
    ''' supplier (PRO) or article (ART) record as the header. An output file that already exists is
    ''' opened, not rebuilt.
    ''' </summary>
    Private Sub Crea_Documento_Word(Doc As String, Tip As String, Num As String, CliProArt As String, Documento As String, Cop_Art As String)
        Dim X As Char, NUEVO As String, Des_Car As String, Grabar As Boolean
        Dim G As Integer, J As Integer, G1 As Integer, Texto As String
        Dim Fil_Car As DataRow = Nothing : Dim Sta_Car, Nom_Doc As String
        Dim DTS_CAR As DataSet, DTS_Crc As DataSet = Nothing, W1 As Boolean
        Dim CA As DataRow, Err_Dir As Boolean, Tte As String
        Dim Nom_Abr As String, DirAux As String, Ext_Doc As String, NomDocAux As String
        Dim DirInf As String = ""

        ' DirAux starts as Glo_Path. A non-empty DIRDOC parameter, with a trailing backslash
        ' added, replaces the Glo_PathSinEmp part of it.
        DirAux = Glo_Path
        Texto = Par("DIRDOC") ' Recoge Directorio personalizado de documentos 

        ' Si la última letra de Texto no es "\" se añade
        If Not Nada(Texto, False) Then

            If Not (Mid(Texto, Len(Texto), 1) = "\") Then
                Texto = Texto & "\"
            End If

            DirAux = Replace(DirAux, Glo_PathSinEmp, Texto)

        End If

        ' "E" marks client output and "R" supplier output. Only "E" with a document allows the
        ' contact and address override further down.
        Tte = "E"

        DTS_Crc = Nothing
        ' W1 True means there are no DRC rows to substitute. J -1 means no DRC row is current yet.
        W1 = True
        J = -1

        ' Document mode needs all three of Doc, Tip and Num to be non-empty. If any one is empty,
        ' Cop_Art decides the source instead.
        If Doc <> "" And Tip <> "" And Num <> "" Then

            Sta_Car = "SELECT * FROM DRC WHERE DOCDRC = '" & Replace(Doc, "'", "''") & "' AND TIPDRC = '" & Replace(Tip, "'", "''") & "' AND CDCDRC = " & Valor_Str(Valor(Num)) & " ORDER BY LINDRC"
            DTS_CAR = Datos.Sel(Sta_Car, "", "", False, False, "", "", False)

            ' Only when the document has line rows does W1 become False, which lets DRC
            ' placeholders take values.
            If DTS_CAR.Tables(0).Rows.Count > 0 Then W1 = False

            ' The LEFT JOINs keep the document when contact, client, payment or agent rows are
            ' missing. The INNER JOIN on DIE drops it when the delivery address does not exist,
            ' and that leads to the not-found message.
            Sta_Car = "SELECT CRC.*,CLI.*,FPA.DESFPA,AGE.NOMAGE,CLP.PERCLP, CLP.TE1CLP, CLP.EMACLP, DIE.* FROM (((CRC LEFT JOIN CLP ON CRC.CLICRC = CLP.CLICLP AND CRC.CLPCRC = CLP.CODCLP) LEFT JOIN CLI ON CRC.CLICRC = CLI.CODCLI) LEFT JOIN FPA ON CRC.FPACRC = FPA.CODFPA) LEFT JOIN AGE ON CRC.AGECRC = AGE.CODAGE INNER JOIN DIE ON CLICRC = CLIDIE AND DIECRC = CODDIE WHERE DOCCRC = '" & Replace(Doc, "'", "''") & "' AND TIPCRC = '" & Replace(Tip, "'", "''") & "' AND NUMCRC = " & Valor_Str(Valor(Num))
            DTS_Crc = Datos.Sel(Sta_Car, "", "", False, False, "", "", False)

            If DTS_Crc.Tables(0).Rows.Count = 0 Then

                MsgBox("Presupuesto / Cliente / Forma de pago o Agente no encontrados")
                Fila_Comun = Nothing

                Exit Sub
            End If

            Fila_Comun = DTS_Crc.Tables(0).Rows(0)
            ' CliProArt is replaced by the document's own client, which later names the output
            ' folder.
            CliProArt = DTS_Crc.Tables(0).Rows(0).Item("CLICRC")

            If Nada(CliProArt, True) Then
                Fila_Comun = Nothing
                Exit Sub
            End If

        Else
            ' W1 stays True in this branch, so DRC placeholders are blanked whatever this query
            ' returns. DTS_CAR still supplies the DRC column names for the lookups below.
            Sta_Car = "SELECT * FROM DRC WHERE DOCDRC = '__'"

            DTS_CAR = Datos.Sel(Sta_Car, "", "", False, False, "", "", False)

            Select Case Cop_Art
                Case "CLI"

                    If Nada(CliProArt, True) Then
                        Fila_Comun = Nothing
                        Exit Sub
                    End If

                    ' Client and supplier folders use a letter plus a seven-digit code. For
                    ' example, client 42 gives DirAux & "C0000042".
                    DirInf = DirAux & "C" & Format(Valor(CliProArt), "0000000")

                    Sta_Car = "SELECT * FROM CLI WHERE CODCLI = " & Valor_Str(Valor(CliProArt))
                    DTS_Crc = Datos.Sel(Sta_Car, "", "", False, False, "", "", False)

                    If DTS_Crc.Tables(0).Rows.Count = 0 Then
                        Fila_Comun = Nothing
                        Exit Sub
                    End If

                    Fila_Comun = DTS_Crc.Tables(0).Rows(0)

                Case "PRO"

                    Tte = "R"

                    If Nada(CliProArt, True) Then
                        Fila_Comun = Nothing
                        Exit Sub
                    End If

                    DirInf = DirAux & "P" & Format(Valor(CliProArt), "0000000")

                    Sta_Car = "SELECT * FROM PRO WHERE CODPRO = " & Valor_Str(Valor(CliProArt))
                    DTS_Crc = Datos.Sel(Sta_Car, "", "", False, False, "", "", False)

                    If DTS_Crc.Tables(0).Rows.Count = 0 Then Fila_Comun = Nothing : Exit Sub
                    Fila_Comun = DTS_Crc.Tables(0).Rows(0)

                Case "ART"
                    If Nada(CliProArt, False) Then
                        Fila_Comun = Nothing
                        Exit Sub
                    End If

                    ' Article folders use the code as typed, without padding.
                    DirInf = DirAux & "A" & CliProArt

                    Sta_Car = "SELECT * FROM ART WHERE CODART = '" & Replace(CliProArt, "'", "''") & "'"
                    DTS_Crc = Datos.Sel(Sta_Car, "", "", False, False, "", "", False)

                    If DTS_Crc.Tables(0).Rows.Count = 0 Then Fila_Comun = Nothing : Exit Sub
                    Fila_Comun = DTS_Crc.Tables(0).Rows(0)

            End Select

        End If

        If DTS_Crc.Tables(0).Rows.Count > 0 Then

            CA = DTS_Crc.Tables(0).Rows(0)

            ' CA is the same DataRow object as Rows(0), so the override below reads the row after
            ' QuitarNulos has handled it.
            QuitarNulos(CA, True, False, "")

            '** Parche de bidones
            If Tte = "E" And Doc <> "" And Tip <> "" And Num <> "" Then

                ' CLIP°
                ' En los TL°
                ' Si PERCLP no está vacío lo sustituyo por PERCLI
                If Not Nada(DTS_Crc.Tables(0).Rows(0).Item("PERCLP"), False) Then
                    ' These substitutions change only the row in memory that feeds the
                    ' placeholders. Nothing here writes them back to the database.
                    DTS_Crc.Tables(0).Rows(0).Item("PERCLI") = DTS_Crc.Tables(0).Rows(0).Item("PERCLP")
                End If
                ' Si TE1CLP no está vacío lo sustituyo por TELCLI
                If Not Nada(DTS_Crc.Tables(0).Rows(0).Item("TE1CLP"), False) Then
                    DTS_Crc.Tables(0).Rows(0).Item("TELCLI") = DTS_Crc.Tables(0).Rows(0).Item("TE1CLP")
                End If
                ' Si EMACLP no está vacío lo sustituyo por EMACLI
                If Not Nada(DTS_Crc.Tables(0).Rows(0).Item("EMACLP"), False) Then
                    DTS_Crc.Tables(0).Rows(0).Item("EMACLI") = DTS_Crc.Tables(0).Rows(0).Item("EMACLP")
                End If
                '* Generar DIRCLI, POBCLI y PRVCLI a partir de DIE°, POE°, PRV° son obligatorios??
                ' Si DIRCLI no es igual DIE° ó POBCLI no es igual POE° traspasar

                If DTS_Crc.Tables(0).Rows(0).Item("DIRCLI") <> DTS_Crc.Tables(0).Rows(0).Item("DIEDIE") Or
                    DTS_Crc.Tables(0).Rows(0).Item("POBCLI") <> DTS_Crc.Tables(0).Rows(0).Item("POEDIE") Then
                    DTS_Crc.Tables(0).Rows(0).Item("DIRCLI") = DTS_Crc.Tables(0).Rows(0).Item("DIEDIE")
                    DTS_Crc.Tables(0).Rows(0).Item("POBCLI") = DTS_Crc.Tables(0).Rows(0).Item("POEDIE")
                    ' The province is copied only together with address and town, when either of
                    ' those differs from the delivery address.
                    DTS_Crc.Tables(0).Rows(0).Item("PROCLI") = DTS_Crc.Tables(0).Rows(0).Item("PREDIE")
                End If
                '*** Fin de Parche

            End If

        End If

        ' Document mode always uses the client folder and names the file CRC plus the seven-digit
        ' number. For example, client 42 and Num 15 give ...\C0000042\CRC0000015.DOC.
        If Doc <> "" And Tip <> "" And Num <> "" Then
            DirInf = DirAux & "C" & Format(Valor(CliProArt), "0000000")
            Nom_Doc = DirInf & "\CRC" & Format(Valor(Num), "0000000") & ".DOC"
        Else
            ' The short name has its spaces turned into underscores and a "-" put in front. For
            ' example, "oferta mayo" becomes "-oferta_mayo", and an empty answer adds nothing to
            ' the name.
            Nom_Abr = InputBox("Indique nombre del documento", "Nombre abreviado")
            If Not Nada(Nom_Abr, False) Then
                Nom_Abr = Replace(Nom_Abr, " ", "_")
                Nom_Abr = "-" & Nom_Abr
            End If

            If Cop_Art = "ART" Then
                Nom_Doc = DirInf & "\" & CliProArt & Nom_Abr & ".DOC"
            Else
                Nom_Doc = DirInf & "\DOC" & formato(Date.Today, "yyyymmdd", 0) & Nom_Abr & ".DOC"
            End If

        End If

        ' A "/" in the built name, for example one typed into the short name or part of an article
        ' code, stops generation.
        If InStr(Nom_Doc, "/") > 0 Then
            MsgBox("Carácteres no permitidos en " & Nom_Doc)
            Fila_Comun = Nothing
            Exit Sub
        End If


        If Not Existe_dir(DirInf, False) Then MkDir(DirInf)
        ' Opens the existing file and stops, so this method never overwrites a document it
        ' generated before.
        If Existe_fic(Nom_Doc, False) Then

            Abre_Fichero(Nom_Doc, "", False, "")
            Fila_Comun = Nothing
            Exit Sub

        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' A template path containing ":\" is used as given. Any other name is looked for under
        ' DirAux and, if missing, copied there from AppDrive\WSOFYS-7.
        If InStr(Documento, ":\") > 0 Then
            NomDocAux = Documento
        Else
            NomDocAux = DirAux & Documento
        End If


        If Not Existe_fic(NomDocAux, False) Then

            If Not Existe_fic(AppDrive & "\WSOFYS-7\" & Documento, False) Then

                MsgBox("Debe crear con el Word un documento patrón " & NomDocAux & ". Pulse en Ayuda para más información.")
                Fila_Comun = Nothing
                Exit Sub
            Else
                FileCopy(AppDrive & "\WSOFYS-7\" & Documento, NomDocAux)

            End If


        End If

        ' File numbers 1 (template) and 2 (output) are fixed. The Finally block closes both and
        ' restores the cursor even when the copy throws.
        Try
        FileOpen(1, NomDocAux, OpenMode.Binary, OpenAccess.Read)

        FileOpen(2, Nom_Doc, OpenMode.Binary, OpenAccess.Write)

        ' Characters that do not start a marker reach the FilePut at the bottom of the loop
        ' unchanged.
        While Not EOF(1)

            FileGet(1, X)

            ' A placeholder is "@@", exactly six name characters, then optional underscores. G1
            ' starts at 8 and gains one per underscore, so "@@NOMCLI___" is written through
            ' formato with width 11. The character that ends the run is written after it.
            If X = "@" Then
                FileGet(1, X)
                If X = "@" Then

                    NUEVO = ""


                    For G = 1 To 6
                        FileGet(1, X)

                        NUEVO = NUEVO & X

                    Next G

                    G1 = 8

                    ' Header columns are looked up first, then DRC columns from row J. An unknown
                    ' name is blanked when W1 is True and otherwise copied back as "@@" plus the
                    ' name.
                    If DTS_Crc.Tables(0).Columns.IndexOf(NUEVO) = -1 Then

                        If W1 Or DTS_CAR.Tables(0).Columns.IndexOf(NUEVO) = -1 Then

                            If W1 Then

                                ' Leer siguientes espacios
                                FileGet(1, X)
                                If X = "_" Then
                                    While X = "_"
                                        FileGet(1, X)
                                        G1 = G1 + 1
                                    End While
                                    FilePut(2, formato("", "", G1))
                                    FilePut(2, X)

                                Else
                                    FilePut(2, formato("", "", G1))
                                    FilePut(2, X)
                                End If

                            Else
                                FilePut(2, "@")
                                FilePut(2, "@")

                                For G = 1 To 6
                                    FilePut(2, Mid(NUEVO, G, 1))
                                Next G


                            End If


                        Else

                            ' Only @@CODDRC moves J to the next DRC row, and later DRC fields read
                            ' that row. Before the first CODDRC the other DRC fields are blanked.
                            ' After the last row J returns to -1 and W1 becomes True for good.
                            ' With two rows and three CODDRC blocks, the third block comes out
                            ' blank.
                            Do

                                If W1 Or (J = -1 And NUEVO <> "CODDRC") Then
                                    ' Leer siguientes espacios
                                    FileGet(1, X)
                                    If X = "_" Then
                                        While X = "_"
                                            FileGet(1, X)
                                            G1 = G1 + 1
                                        End While
                                        FilePut(2, formato("", "", G1))
                                        FilePut(2, X)
                                    Else
                                        FilePut(2, formato("", "", G1))
                                        FilePut(2, X)
                                    End If
                                    ' Continue While jumps to the outer character loop, which
                                    ' skips the bottom FilePut because the terminator is already
                                    ' written.
                                    Continue While
                                Else

                                    If NUEVO = "CODDRC" Then
                                        J = J + 1
                                        If J > DTS_CAR.Tables(0).Rows.Count - 1 Then
                                            J = -1
                                            W1 = True
                                        Else
                                            Exit Do
                                        End If
                                    Else
                                        Exit Do
                                    End If
                                End If

                            Loop

                            ' Leer siguientes espacios
                            FileGet(1, X)

                            If X = "_" Then
                                While X = "_"
                                    FileGet(1, X)
                                    G1 = G1 + 1
                                End While
                                FilePut(2, formato(Traduce_Campos_Row("!D-" & NUEVO, DTS_CAR.Tables(0).Rows(J)), "", G1))
                                FilePut(2, X)
                            Else
                                FilePut(2, formato(Traduce_Campos_Row("!D-" & NUEVO, DTS_CAR.Tables(0).Rows(J)), "", G1))
                                FilePut(2, X)
                            End If

                        End If


                    Else
                        ' Leer siguientes espacios
                        FileGet(1, X)

                        If X = "_" Then
                            While X = "_"
                                FileGet(1, X)
                                G1 = G1 + 1
                            End While
                            FilePut(2, formato(Traduce_Campos_Row("!D-" & NUEVO, DTS_Crc.Tables(0).Rows(0)), "", G1))
                            FilePut(2, X)
                        Else
                            FilePut(2, formato(Traduce_Campos_Row("!D-" & NUEVO, DTS_Crc.Tables(0).Rows(0)), "", G1))
                            FilePut(2, X)
                        End If

                    End If

                    ' The placeholder and its terminator are already written, so the common write
                    ' at the bottom is skipped.
                    Continue While

                Else
                    ' Se busca @XXXXXX@ pero está @@X@
                    ' Se escribe @ y se sigue a @@X@
                    FilePut(2, "@")
                End If
            ElseIf X = "#" Then

                FileGet(1, X)

                If X = "#" Then

                    FileGet(1, X)

                    If X = "#" Then

                        FileGet(1, X)
                        If X = "!" Or X = "F" Then

                            FilePut(2, "   ")
                            Des_Car = X
                            Grabar = False
                            G1 = 1

                            While Not Grabar And Not EOF(1)

                                FileGet(1, X)

                                If X = "#" Then

                                    FileGet(1, X)
                                    If X = "#" Then

                                        FileGet(1, X)
                                        If X = "#" Then

                                            Grabar = True

                                            ' Si encotramos 3 #,seguidas y alguna no es #/. lo grabo tal cual. Bien si es CTRL-C, CTRL-CR etc..
                                        Else
                                            ' One or two "#" inside the body stay part of it, and
                                            ' G1 counts every character kept.
                                            G1 = G1 + 3
                                            Des_Car = Des_Car & "##" & X
                                        End If

                                    Else

                                        G1 = G1 + 2
                                        Des_Car = Des_Car & "#" & X
                                    End If
                                Else
                                    G1 = G1 + 1
                                    Des_Car = Des_Car & X
                                End If

                            End While

                            NUEVO = Procesa_Funcion(Des_Car)
                            FilePut(2, formato(NUEVO, "", G1))
                            FilePut(2, "   ")
                            Continue While

                        Else

                            ' ### followed by anything else is copied as it stands. X itself is
                            ' written by the common write below.
                            FilePut(2, "#")
                            FilePut(2, "#")
                            FilePut(2, "#")

                        End If

                    Else
                        ' Fewer than three "#" are written back as read, and the character after
                        ' them follows through the common write.
                        FilePut(2, "#")
                        FilePut(2, "#")
                    End If
                Else
                    FilePut(2, "#")
                End If
            End If

            FilePut(2, X)

        End While

        Finally
        FileClose(1)
        FileClose(2)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
        End Try

        ' Opens the new document only after both file handles are closed.
        Abre_Fichero(Nom_Doc, "", False, "")

        Fila_Comun = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow

    End Sub

    ''' <summary>
    ''' The first rule that matches sets the title: the task user, then Invidente, then a
    ''' point-of-sale screen with a company, then a warning, then demo mode, then development, then
    ''' LORDATEC, and finally the default.
    ''' </summary>
    Public Sub Titulo_Pantalla(Optional ByVal Accion As String = "")

        ' Task users get the task count as three digits, the last task and its time, and
        ' "Meltavia". The comma in the formatted times becomes ":". Msg2 shows the next task, and
        ' the current second marks each refresh.
        If Mid(Glo_Usu, 1, 6) = "TAREAS" Then ' Pantalla Solicitud de Servicios

            Me.Text = "(" & Glo_Catalogo & " - " & Glo_Usu & ") > Tareas " & Format(Num_Tareas, "000") & "   Última : " & Ultima_Tarea & "   " & Ultima_Fecha_Tarea & " - " & Replace(formato(Ultima_Hora_Tarea, "00.00", 0), ",", ":") & "   Meltavia" & Accion
            Msg2.Text = "  Próxima Tarea   " & Proxima_Tarea & "  en  " & Replace(formato(Minutos_Faltan_Tarea, "00.00", 0), ",", ":") & "  " & Format(DateTime.Now.Second, "00") & "(act)"

            Exit Sub

        End If

        If Invidente Then
            Me.Text = TitFrm & " " & Accion

            Exit Sub

        End If
        ' The company name comes from the text box "EMP" & Fic. An empty box lets point-of-sale
        ' screens fall through to the general rules.
        If Mid(Pantalla, 1, 5) = "M-TPV" And TextoText("EMP" & Fic) <> "" Then
            If Glo_ModoDemostracion Then
                Me.Text = "(Demostración - " & TextoText("EMP" & Fic) & ") > " & " - " & Accion
            Else
                Me.Text = "(" & Glo_Catalogo & " - " & TextoText("EMP" & Fic) & ") > " & " - " & Accion
            End If
            Exit Sub
        End If
        ' Warning actions drop the catalogue and user suffix only on version 11 forms. On other
        ' forms they get the same suffixes as any action.
        If Version11(EstFrm) And InStr(Accion, "<< AVISO >>") > 0 Then
            Me.Text = TitFrm & " - " & Accion
        Else
            If Glo_ModoDemostracion Then
                Me.Text = TitFrm & " - " & Accion & " (Demostración )"
            Else
                If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
                    ' The development title also shows Glo_Dns in brackets next to the catalogue
                    ' and user.
                    Me.Text = TitFrm & " - " & Accion & " (" & Glo_Catalogo & " [" & Glo_Dns & "] - " & Glo_Usu & ")"
                Else
                    If Empresa("LORDATEC") Then
                        Me.Text = "{" & Glo_Usu & "} " & TitFrm & " - " & Accion & " (" & Glo_Catalogo & ")"
                    Else
                        Me.Text = TitFrm & " - " & Accion & " (" & Glo_Catalogo & " - " & Glo_Usu & ")"
                    End If
                End If
            End If
        End If

    End Sub

End Class
