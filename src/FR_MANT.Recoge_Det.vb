' Two routines import lines captured by a handheld terminal into the detail grid named by Ddc.
' Each one may first run an external transfer program that writes a capture file to disk, then
' waits for that file and offers the user a retry. It then reads the file line by line and
' resolves each article code. For each line it fills a newly inserted grid line, asks Precios for
' price and discounts, and saves the line with Graba_Detalle, cancelling it if saving fails. Both
' set the Par_Tab "ST0" column caption to "N" while they run and restore the saved caption in a
' Finally; afterwards they delete the capture file and leave an empty line inserted.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports Gma.QrCodeNet.Encoding
Imports MailKit
Imports System.Net.WebRequestMethods
Imports System.Net.Http
Imports Microsoft.Graph


Partial Public Class FR_MANT
    Inherits Form

    ''' <summary>
    ''' Imports CAP-STO.TXT, taking the article code from field 1 and the quantity from field 2. How
    ''' the line is split depends on the CAPTIP parameter.
    ''' </summary>
    Private Sub Recoge_Det(ByVal Ddc As String)
        'Estructura de bloque. Cada bloque contiene los siguentes campos separados por TAB (Ascii 9): 
        ' CODIGO DE ARTICULO (EAN 13) ,importe_00, Lote/caducidad o clave para asociar a la factura de compra, Cantidad, Usuario, Fecha, Hora,...
        'Ej: ST0-Linea 1 de detalle-ddc="W3"
        '04546526262,  2.00,  Usowasrrgfdzar22A-08-2017 10:30:21,  "
        'ST0-Linea 2 de detalle-ddc="W3"
        '8094524522  ,  4.00  , Usowasrrgfdzar22A-08-2017 10:30:21 , 

        Dim Ds_Art As DataSet  'se usan para la consulta de tablas en la bd3
        Dim Art_Tr As Boolean
        Dim Campos() As String
        Dim Ej_x_default As String
        Dim Eor As String
        Dim Eor_Cli As String
        Dim Imp_00 As Double
        Dim Lin As String
        Dim Unidades As Double
        Dim Lote_Compra As String
        Dim Clave_Compra As String
        Dim Albaran_Compra As String
        Dim Desglose As String = ""
        Dim CFG_ST0 As String
        Dim Pun_Lot_Cad As Short
        Dim CFG_CapCombo As String
        Dim CFG_Lote As String
        Dim P_Pun As Integer
        Dim Precio As Double
        Dim Dto1 As Double
        Dim Dto2 As Double
        Dim Dto3 As Double
        Dim Dto4 As Double
        Dim Oferta As Boolean

        '
        CFG_ST0 = Par("ST0")
        ' The current caption is kept in CFG_ST0 before it is forced to "N". The outer Finally
        ' puts it back even when an exception escapes the import.
        Par_Tab.Columns("ST0").Caption = "N"
        Try
        CFG_CapCombo = Par("CAPCOM")
        ' An empty CAPCOM setting falls back to port "2", which is passed to ptcomm3 as /comport.
        If Nada(CFG_CapCombo, False) Then CFG_CapCombo = "2"

        Lote_Compra = ""
        Clave_Compra = ""
        Albaran_Compra = ""
        Pun_Lot_Cad = 1
        CFG_Lote = Par("CAPTIP")
        ' With CAPTIP "1" and any company other than MELLENIA, ptcomm3 transfers the data. Shell
        ' is called with Wait True, so the routine blocks until that program exits.
        If CFG_Lote = "1" AndAlso Not Empresa("MELLENIA") Then
            If Existe_fic(AppDrive & "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive & "\jgplus5\ptcomm3" & " /exit /comport:" & CFG_CapCombo & " /ptaddr:A /batch:" & AppDrive & "\wsofys-7\PT600REC.TXT", vbMinimizedNoFocus, True)
            Else
                ' If ptcomm3 is missing but ptcomm exists, ptcomm is copied to ptcomm3 and the
                ' user is told to try again. Nothing is transferred on this call.
                If Existe_fic(AppDrive & "\jgplus5\ptcomm.exe", 0) Then
                    FileCopy(AppDrive & "\jgplus5\ptcomm.exe", AppDrive & "\jgplus5\ptcomm3.exe")
                    MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
                End If
            End If
        End If

        ' CAPTIP "2" runs the Scanpal IR reader instead, and its lines are split on commas below.
        If CFG_Lote = "2" Then
            Shell(AppDrive & "\Archivos de programa\Metrologic Instruments\Scanpal 2\IR Utilities\IR_Read", vbMinimizedNoFocus, True)
        End If

        ' Espera_Archivo runs before each check. The loop ends when the file exists or the user
        ' answers anything but Yes; in the second case the check below skips the whole import.
        Do
            Espera_Archivo(AppDrive & "\WSOFYS-7\CAP-STO.TXT")
        Loop Until Existe_fic(AppDrive & "\WSOFYS-7\CAP-STO.TXT", True) OrElse MsgBoxResult.Yes <> MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?", MsgBoxStyle.YesNo)

        ' Campos starts as a one-element array. If CAPTIP is not "1", "2" or "PRUEBAS", no split
        ' runs, UBound stays 0 and every line is skipped without a message.
        ReDim Campos(0)
        Eor = Set_Eor(Ddc)
        Eor_Cli = Set_Fic_Cab(Ddc, Eor)
        ' For "E" the header text boxes are built with the CLI prefix and CPEDIE; otherwise PRO
        ' and CPEDIP are used. These names feed the Precios call.
        If Eor = "E" Then
            Ej_x_default = "CLI"
            Desglose = "CPEDIE"
        Else
            Ej_x_default = "PRO"
            Desglose = "CPEDIP"
        End If

        Graba_Grids("")
        If Existe_fic(AppDrive & "\WSOFYS-7\CAP-STO.TXT", False) Then
            FileOpen(1, AppDrive & "\WSOFYS-7\CAP-STO.TXT", OpenMode.Input)
            Try
            ' The line already pending in the grid is saved when Linea_ok accepts it. It is
            ' cancelled when Linea_ok rejects it or when saving fails.
            If Linea_ok(Gi.Item(Ddc)) Then
                If Not Graba_Detalle(Gi.Item(Ddc), True, True) Then
                    Cancela_Detalle(Gi.Item(Ddc), "")
                End If
            Else
                Cancela_Detalle(Gi.Item(Ddc), "")
            End If

            Do While Not EOF(1)
                Lin = LineInput(1)
                ' A physical line with no tab is joined to the next one, so a record split over
                ' two lines is read as one. Only one following line is ever appended.
                If InStr(Lin, vbTab) = 0 AndAlso Not EOF(1) Then Lin = Lin & LineInput(1)
                Lin = Replace(Lin, Chr(14), "")
                If CFG_Lote = "1" Then Campos = Get_Campos_Tab(Lin)
                If CFG_Lote = "2" Then Campos = Get_Campos_Coma(Lin)
                If CFG_Lote = "PRUEBAS" Then Campos = Get_Campos_Tab(Lin)
                ' The code is read from Campos(1) and the quantity from Campos(2). A line giving
                ' fewer elements is skipped silently.
                If UBound(Campos) >= 2 Then
                    ' Dots become commas before Valor_00, so "2.00" is passed as "2,00".
                    Imp_00 = Valor_00(Replace(Campos(2), ".", ","))
                    ' Only a nonzero quantity resets the lot state, with Clave_Compra set to a
                    ' single space. A zero-quantity line keeps the lot, key, delivery note and
                    ' Pun_Lot_Cad left by the previous line.
                    If Imp_00 <> 0 Then
                        Pun_Lot_Cad = 1 : Lote_Compra = "" : Clave_Compra = " " : Albaran_Compra = ""
                    End If
                    ' With LOT "S" and LOTPUNT not "N", text after the first dot becomes the lot
                    ' key, up to 20 characters. For example, "8094524522.L23" gives code
                    ' "8094524522" and key "L23", and "8094524522." gives key " ".
                    If Par("LOT") = "S" AndAlso Par("LOTPUNT") <> "N" Then
                        P_Pun = InStr(Campos(1), ".")
                        If P_Pun > 0 Then
                            Clave_Compra = Trim(Mid(Campos(1), P_Pun + 1, 20))
                            Campos(1) = Trim(Mid(Campos(1), 1, P_Pun - 1))
                            If Clave_Compra = "" Then
                                Clave_Compra = " "
                            End If
                        End If
                    End If
                    Call Traduce_Codigo_Articulo(Campos(1), Lote_Compra, Clave_Compra, Albaran_Compra, Imp_00, Unidades, 0, Pun_Lot_Cad)
                    ' Art_Tr is set by the lookup. A null DT1ART comes back as 0 through ISNULL.
                    Ds_Art = Get_Art_Codigos(Art_Tr, Campos(1), 0, "CODART,DESART,BLQART,BLQCLIART,BLQPROART,PROART,FAMART,PV1ART,PV2ART,PV3ART,PV4ART,PV5ART,PV6ART,IVAART,UNCART,ISNULL(DT1ART,0) AS DT1ART,IOFART,FOFART,AODART", False, 0)
                    ' A known article with a non-blank code goes through. So does a blank code
                    ' with zero quantity; in that case, if Art_Tr is True, no line is inserted and
                    ' only the lot and CA2 fields of the current line are set before saving.
                    If (Art_Tr = False And Not Nada(Campos(1), False) And UBound(Campos) >= 2) Or (Campos(1) = "" And Imp_00 = 0) Then
                        If Art_Tr = False Then
                            Call Inserta_Linea(Gi.Item(Ddc))
                            ' Assignments wait until the COD box stops being ReadOnly after
                            ' Inserta_Linea. The loop has no limit.
                            Do While Texto("COD" & Ddc).ReadOnly
                                Application.DoEvents()
                            Loop
                            ' A block on the article, or on the customer or supplier side chosen
                            ' by Set_Eor, only shows a warning. The line is still imported.
                            If Cadena(Ds_Art.Tables(0).Rows(0)("BLQART")) = "S" Or (Set_Eor(Ddc) = "E" And Cadena(Ds_Art.Tables(0).Rows(0)("BLQCLIART")) = "S") Or (Set_Eor(Ddc) = "R" And Cadena(Ds_Art.Tables(0).Rows(0)("BLQPROART")) = "S") Then
                                MsgBox("AVISO: Artículo " & Ds_Art.Tables(0).Rows(0)("CODART") & " está bloqueado")
                            End If
                            Texto("COD" & Ddc).Text = Ds_Art.Tables(0).Rows(0)("CODART")
                            Texto("DES" & Ddc).Text = Ds_Art.Tables(0).Rows(0)("DESART")
                            Texto("CAN" & Ddc).Text = Imp_00
                        End If
                        If Par("LOT") = "S" Then
                            If Existe_Texto("LOT" & Ddc) Then
                                Texto("LOT" & Ddc).Text = Clave_Compra
                                ' When a lot is written from the capture, WLOT is marked "MAN".
                                Texto("WLOT").Text = "MAN"
                            End If
                        End If
                        'Gestion Maquilado
                        If Not Nada(Albaran_Compra, False) Then
                            ' A delivery note from Traduce_Codigo_Articulo goes into CA2.
                            Texto("CA2" & Ddc).Text = Albaran_Compra
                        End If
                        If Art_Tr = False Then

                            ' Precios returns price, four discounts and the offer flag through its
                            ' arguments. Only Precio and Dto1 to Dto3 are copied back to the grid.
                            Call Precios(Eor, Ds_Art.Tables(0).Rows(0)("CODART"), Imp_00,
                                         Texto(Ej_x_default & Eor_Cli).Text,
                                         Texto("FEC" & Eor_Cli).Text,
                                         Texto(Desglose).Text,
                                         Eor_Cli,
                                         0,
                                         Ds_Art.Tables(0).Rows(0)("PROART"),
                                         Ds_Art.Tables(0).Rows(0)("FAMART"),
                                         Ds_Art.Tables(0).Rows(0)("PV1ART"),
                                         Ds_Art.Tables(0).Rows(0)("PV2ART"),
                                         Ds_Art.Tables(0).Rows(0)("PV3ART"),
                                         Ds_Art.Tables(0).Rows(0)("PV4ART"),
                                         Ds_Art.Tables(0).Rows(0)("PV5ART"),
                                         Ds_Art.Tables(0).Rows(0)("PV6ART"),
                                         Ds_Art.Tables(0).Rows(0)("IVAART"),
                                         Ds_Art.Tables(0).Rows(0)("UNCART"),
                                         Ds_Art.Tables(0).Rows(0)("DT1ART"),
                                         Texto("TAR" & Ej_x_default).Text,
                                         Texto("TTA" & Ej_x_default).Text,
                                         Precio,
                                         Dto1,
                                         Dto2,
                                         Dto3,
                                         Dto4,
                                         Oferta,
                                         "",
                                         Cadena(Ds_Art.Tables(0).Rows(0)("IOFART")),
                                         Cadena(Ds_Art.Tables(0).Rows(0)("FOFART")),
                                         TextoText("DIE" & Fic),
                                         IdPantalla,
                                         , , ,
                                         TextoText("ALM" & Ddc))
                            Texto("PRE" & Ddc).Text = Precio
                            Texto("DT1" & Ddc).Text = Dto1
                            Texto("DT2" & Ddc).Text = Dto2
                            Texto("DT3" & Ddc).Text = Dto3
                            ' AODART is written only when the AOD box exists and is visible.
                            If Existe_Texto("AOD" & Ddc) AndAlso Texto("AOD" & Ddc).Visible = True Then
                                Texto("AOD" & Ddc).Text = Ds_Art.Tables(0).Rows(0)("AODART")
                            End If
                        End If
                        If Not Graba_Detalle(Gi.Item(Ddc), True, True) Then
                            Cancela_Detalle(Gi.Item(Ddc), "")
                        End If
                    Else
                        ' This covers an article not found, and a blank code whose quantity is not
                        ' zero.
                        MsgBox("AVISO: Código de artículo en blanco o no encontrado" & vbCrLf & "Artículo:" & Campos(1))
                    End If
                End If
            Loop
            Finally
            ' File number 1 is released even if a line throws. An exception still skips the Kill
            ' below, so the capture file stays on disk for another attempt.
            FileClose(1)
            End Try
            ' The file is deleted only after all lines are read and the file is closed.
            Kill(AppDrive & "\WSOFYS-7\CAP-STO.TXT")
            ' An empty line is left ready in the grid after the import.
            Call Inserta_Linea(Gi.Item(Ddc))
        End If 'Fic Capturadas
        Ds_Art = Nothing
        Finally
        Par_Tab.Columns("ST0").Caption = CFG_ST0 'Ya vuelvo a su estado normal
        End Try
    End Sub
    ''' <summary>
    ''' Imports CAP-ENT.TXT, always split on tabs. The quantity comes from field 3, and an article
    ''' record is created when the lookup sets Art_Tr for a non-blank code.
    ''' </summary>
    Private Sub Recoge_Entradas(ByVal Ddc As String)
        'Estructura de bloque. Cada bloque contiene los siguentes campos separados por TAB (Ascii 9): 
        ' CODIGO DE ARTICULO (EAN 13) ,importe_00, Lote/caducidad o clave para asociar a la factura de compra, Cantidad, Usuario, Fecha, Hora,...
        'Ej: DES-Linea 1 de detalle-ddc="W1"
        '04546526262,  2.00,  Usowasrrgfdzar22A-08-2017 10:30:21,  "
        'DES-Linea 2 de detalle-ddc="W1"
        '8094524522  ,  4.00  , Usowasrrgfdzar22A-08-2017 10:30:21 , "
        '  A0092733527923879137564325,      19           ,             1            ,      Usu-001

        Dim Art_Tr As Boolean
        Dim Campos() As String
        Dim Ej_x_default As String
        Dim Eor As String
        Dim Eor_Cli As String
        Dim Imp_00 As Double
        Dim Lin As String
        Dim Unidades As Double
        Dim Clave_Compra As String
        Dim Albaran_Compra As String
        Dim Desglose As String
        Dim Ds_Art As DataSet  'se usan para la consulta de tablas en la bd3
        Dim Art_Nue As DataRow
        Dim CFG_ST0 As String
        Dim CFG_CapComBo As String
        Dim P_Pun As Short
        Dim Precio As Double
        Dim Dto1 As Double
        Dim Dto2 As Double
        Dim Dto3 As Double
        Dim Dto4 As Double
        Dim Oferta As Boolean

        CFG_ST0 = Par("ST0")
        Par_Tab.Columns("ST0").Caption = "N"
        Try
        CFG_CapComBo = Par("CAPCOM")
        If Nada(CFG_CapComBo, False) Then CFG_CapComBo = "2"

        ' Unlike Recoge_Det, the transfer does not depend on CAPTIP. It writes through the
        ' PT600RE1 batch.
        If Not Empresa("MELLENIA") Then
            If Existe_fic(AppDrive & "\jgplus5\ptcomm3.exe", True) Then
                Shell(AppDrive & "\jgplus5\ptcomm3" & " /exit /comport:" & CFG_CapComBo & " /ptaddr:A /batch:" & AppDrive & "\wsofys-7\PT600RE1.TXT", vbMinimizedNoFocus, True)
            Else
                If Existe_fic(AppDrive & "\jgplus5\ptcomm.exe", 0) Then
                    FileCopy(AppDrive & "\jgplus5\ptcomm.exe", AppDrive & "\jgplus5\ptcomm3.exe")
                    MsgBox("Ha sido configurado ptcomm.exe. Inténtelo de nuevo.")
                End If
            End If
        End If

        ' The loop body is empty, so the file check repeats at once, with no Espera_Archivo wait
        ' between prompts.
        Do
        Loop Until Existe_fic(AppDrive & "\WSOFYS-7\CAP-ENT.TXT", True) OrElse MsgBoxResult.Yes <> MsgBox(Datos_Catalogo_Usuario() & " ¿Desea reintentar?", MsgBoxStyle.YesNo)

        Eor = Set_Eor(Ddc)
        Eor_Cli = Set_Fic_Cab(Ddc, Eor)
        If Eor = "E" Then
            Ej_x_default = "CLI"
            Desglose = "CPEDIE"
        Else
            Ej_x_default = "PRO"
            Desglose = "CPEDIP"
        End If

        Graba_Grids("")
        If Existe_fic(AppDrive & "\WSOFYS-7\CAP-ENT.TXT", False) Then
            FileOpen(1, AppDrive & "\WSOFYS-7\CAP-ENT.TXT", OpenMode.Input)
            Try
            ' The pending grid line is saved without a Linea_ok check, and cancelled if saving
            ' fails.
            If Graba_Detalle(Gi.Item(Ddc), True, True) = False Then
                Call Cancela_Detalle(Gi.Item(Ddc), "")
            End If
            Do While Not EOF(1)
                Lin = LineInput(1)
                ' As in Recoge_Det, a line with no tab is joined to exactly one following line.
                If InStr(Lin, vbTab) = 0 AndAlso Not EOF(1) Then Lin = Lin & LineInput(1)
                Lin = Replace(Lin, Chr(14), "")

                Campos = Get_Campos_Tab(Lin)
                ' Lot key and delivery note are reset for every line here, so nothing carries over
                ' from the previous record.
                Clave_Compra = " " : Albaran_Compra = ""
                If Par("LOT") = "S" AndAlso Par("LOTPUNT") <> "N" Then
                    P_Pun = InStr(Campos(1), ".")
                    If P_Pun > 0 Then
                        ' The text after the first dot is the lot key, as in Recoge_Det; an empty
                        ' remainder becomes " ".
                        Clave_Compra = Trim(Mid(Campos(1), P_Pun + 1, 20))
                        Campos(1) = Trim(Mid(Campos(1), 1, P_Pun - 1))
                        If Clave_Compra = "" Then
                            Clave_Compra = " "
                        End If
                    End If
                End If
                ' The lot argument is passed as "" and Pun_Lot_Cad as 1. Unidades comes before
                ' Imp_00 in this call.
                Call Traduce_Codigo_Articulo(Campos(1), "", Clave_Compra, Albaran_Compra, Unidades, Imp_00, 0, 1)
                Ds_Art = Get_Art_Codigos(Art_Tr, Campos(1), 0, "*", False, 0)
                ' A new ART row is built from the file defaults. The code becomes the EAN only
                ' when it is numeric and 13 characters long, so an 11-character code such as
                ' "04546526262" gets no EAN. The supplier comes from the header and the
                ' description from Campos(2).
                If Art_Tr = True And Not Nada(Campos(1), False) And UBound(Campos) >= 3 Then 'Alta de un artículo nuevo
                    'Está linea puede servir para genera los nuevos artículos
                    Art_Nue = New_row("ART")
                    Art_Nue = Valores_Defecto_Fic(Art_Nue)
                    Art_Nue("CODART") = Campos(1)
                    If IsNumeric(Campos(1)) And Len(Campos(1)) = 13 Then
                        Art_Nue("EANART") = Campos(1)
                    End If
                    Art_Nue("PROART") = Texto("PRO" & Fic).Text
                    Art_Nue("DESART") = Campos(2)
                    QuitarNulos(Art_Nue, True, False, "")
                    ' The row is saved in mode "A" and registered with Crea_Pal. It is then looked
                    ' up again, so Art_Tr and Ds_Art describe the new article for the check below.
                    Call Datos.Graba("ART", Art_Nue, "A", "", False, "", "", "", "", "")
                    Call Crea_Pal(Art_Nue("CODART"), Cadena(Art_Nue("DESART")), "", "", "", "")
                    Ds_Art = Get_Art_Codigos(Art_Tr, Campos(1), 0, "*", False, 0)
                End If
                ' Needs at least four elements because the quantity is read from Campos(3).
                If Art_Tr = False And Not Nada(Campos(1), False) And UBound(Campos) >= 3 Then
                    Call Inserta_Linea(Gi.Item(Ddc))
                    Do While Texto("COD" & Ddc).ReadOnly
                        'No se por que hay que quitar el readonly, pero la asignación no funciona. Creo que esta el readonly provocado por el sub inserta_lin.          
                        Application.DoEvents()
                    Loop
                    Texto("COD" & Ddc).Text = Ds_Art.Tables(0).Rows(0)("CODART")
                    Texto("DES" & Ddc).Text = Ds_Art.Tables(0).Rows(0)("DESART")
                    ' Dots become commas, so "4.00" is passed as "4,00".
                    Unidades = Valor_00(Replace(Campos(3), ".", ","))
                    Texto("CAN" & Ddc).Text = Unidades
                    If Par("LOT") = "S" Then
                        If Existe_Texto("LOT" & Ddc) Then
                            Texto("LOT" & Ddc).Text = Clave_Compra
                            Texto("WLOT").Text = "MAN"
                        End If

                        '25 01 2023
                        If Existe_Texto("CA2" & Ddc) And Not Albaran_Compra = "" Then
                            Texto("CA2" & Ddc).Text = Albaran_Compra
                        End If
                    End If
                    ' Same pricing call as Recoge_Det, except the quantity passed is Unidades. The
                    ' AOD field is not filled afterwards.
                    Call Precios(Eor, Ds_Art.Tables(0).Rows(0)("CODART"), Unidades,
                                 Texto(Ej_x_default & Eor_Cli).Text,
                                 Texto("FEC" & Eor_Cli).Text,
                                 Texto(Desglose).Text,
                                 Eor_Cli,
                                 0,
                                 Ds_Art.Tables(0).Rows(0)("PROART"),
                                 Ds_Art.Tables(0).Rows(0)("FAMART"),
                                 Ds_Art.Tables(0).Rows(0)("PV1ART"),
                                 Ds_Art.Tables(0).Rows(0)("PV2ART"),
                                 Ds_Art.Tables(0).Rows(0)("PV3ART"),
                                 Ds_Art.Tables(0).Rows(0)("PV4ART"),
                                 Ds_Art.Tables(0).Rows(0)("PV5ART"),
                                 Ds_Art.Tables(0).Rows(0)("PV6ART"),
                                 Ds_Art.Tables(0).Rows(0)("IVAART"),
                                 Ds_Art.Tables(0).Rows(0)("UNCART"),
                                 Ds_Art.Tables(0).Rows(0)("DT1ART"),
                                 Texto("TAR" & Ej_x_default).Text,
                                Texto("TTA" & Ej_x_default).Text,
                                 Precio,
                                 Dto1,
                                 Dto2,
                                 Dto3,
                                 Dto4,
                                 Oferta,
                                 "",
                                 Cadena(Ds_Art.Tables(0).Rows(0)("IOFART")),
                                 Cadena(Ds_Art.Tables(0).Rows(0)("FOFART")),
                                 TextoText("DIE" & Fic),
                                 IdPantalla,
                                 , , ,
                                 TextoText("ALM" & Ddc))
                    Texto("PRE" & Ddc).Text = Precio
                    Texto("DT1" & Ddc).Text = Dto1
                    Texto("DT2" & Ddc).Text = Dto2
                    Texto("DT3" & Ddc).Text = Dto3
                    If Not Graba_Detalle(Gi.Item(Ddc), True, True) Then
                        Call Cancela_Detalle(Gi.Item(Ddc), "")
                    End If
                Else
                    ' This shows for blank or unknown codes and for lines with fewer than four
                    ' elements.
                    MsgBox("AVISO: Código de artículo en blanco o no encontrado" & vbCrLf & "Artículo:" & Campos(1))
                End If
            Loop
            Finally
            FileClose(1)
            End Try

            ' This runs only when the loop ends normally, after the file is closed.
            Kill(AppDrive & "\WSOFYS-7\CAP-ENT.TXT")
            Call Inserta_Linea(Gi.Item(Ddc))
        End If 'Fichero existe
        Ds_Art = Nothing
        Finally
        ' The ST0 caption is restored whatever happened during the import.
        Par_Tab.Columns("ST0").Caption = CFG_ST0 'Ya vuelvo a su estado normal
        End Try
    End Sub
End Class
