Option Explicit On

Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports System.Linq.Expressions
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports Microsoft.PointOfService
Imports System.CodeDom
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit
Imports MailKit.Net.Pop3
Imports System.Runtime.CompilerServices
Imports System.Security.Policy
Imports Azure.Core
Imports Microsoft.Win32
Imports System.Diagnostics.Eventing.Reader
Imports System.Resources
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.CodeDom.Compiler
Imports System.Net.Http
Imports Microsoft.Kiota.Abstractions
Imports System.Drawing.Drawing2D
Imports System.Management
Imports WinSCP
Imports [Select].Pdf
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Reflection.Emit


Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    'Parametrización Grid ' Declarados grides auxiliares Sub-Grid y Grid 1..Max_Grids:

    'Comunes:

    Private Function Procesa_Funcion_XX(ByVal LParametros_Llamada As String, ByVal Parametros As String, ByVal Funcion As String, ByRef Funcion_Procesada As Boolean) As String
        ' The flag is cleared first and no path below sets it again, so a caller that checks it
        ' sees the instruction as not handled by this method.
        Funcion_Procesada = False

        ' Any call text starting with "FUN-" that reaches this method is reported as an unknown
        ' instruction. The "FUN-ACTLIN" and "FUN-SI-ES-FASE=" forms are the exceptions and pass
        ' through silently. For example, "FUN-XYZ" with no task running shows the critical box and
        ' also writes the Depura trace.
        If Mid(LParametros_Llamada, 1, 4) = "FUN-" Then
            If Not (Mid(LParametros_Llamada, 1, 10) = "FUN-ACTLIN" Or Mid(LParametros_Llamada, 1, 15) = "FUN-SI-ES-FASE=") Then
                ' While Ejecutando_Tarea is set, only the Depura trace is written, so no modal box
                ' stops the running task.
                If Not Ejecutando_Tarea Then
                    MsgBox("*** AVISO IMPORTANTE ****: Instrucción errónea " & vbCrLf & vbCrLf & LParametros_Llamada, MsgBoxStyle.Critical)
                    Depura("**** Instrucción no existente: " & LParametros_Llamada & " ****", False)
                Else
                    Depura("**** Instrucción no existente: " & LParametros_Llamada & " ****", False)
                End If
            End If
        End If

        ' Whatever happened above, the whole call text goes through Traduce_Campos and that result
        ' is returned. For text that does not start with "FUN-", this is the only work done.
        Dim RetVar As String = Traduce_Campos(LParametros_Llamada, False)

        Return RetVar

    End Function

    ''' <summary>
    ''' Builds a key condition from the unique columns of Campos that also appear in ListaDs table
    ''' 0, reading each value from the form text box of the same name. With Listado True, Cond gets
    ''' a report-style formula using {Fic.Campo} and Cond_Sql gets plain SQL. With Listado False,
    ''' only Cond is filled, with SQL. Comita picks the single quote or the double quote as the
    ''' delimiter.
    ''' </summary>
    Private Sub Condicion_Clave(ByVal Listado As Boolean, ByRef Cond As String, ByRef Cond_Sql As String, ByRef Campo_Sel As String, ByVal Comita As Boolean)
        Dim Campo As String
        Dim Texto As String
        Dim Campo_Texto As String
        Dim I As Int16
        Dim Ninguna_Clave_Informada As Boolean = True
        Dim Simbolo_Comilla As String

        If Comita Then
            Simbolo_Comilla = "'"
        Else
            Simbolo_Comilla = Chr(34)
        End If

        Cond = ""
        Cond_Sql = ""
        Campo_Sel = "" ' Guardará el primer campo clave

        ' Columns are visited in ListaDs order. That order sets the order of the terms and decides
        ' which key becomes Campo_Sel.
        For I = 0 To ListaDs.Tables(0).Columns.Count - 1
            Campo = ListaDs.Tables(0).Columns(I).ColumnName
            If Campos.Columns.IndexOf(Campo) <> -1 Then
                If Campos.Columns(Campo).Unique Then
                    If Campo_Sel = "" Then
                        Campo_Sel = Campo
                    End If
                    Texto = Me.Texto(Campo).Text
                    Campo_Texto = Campos.Columns(Campo).DataType.ToString
                    ' Records whether at least one key box holds a value. In listing mode,
                    ' all-empty keys clear both conditions further down.
                    If Not Nada(Texto, False) Then Ninguna_Clave_Informada = False
                    If Campo_Texto = "System.DateTime" Then
                        If Nada(Texto, False) Then Texto = ""
                        ' Doubling the delimiter keeps an embedded delimiter inside one literal.
                        ' For example, with Comita True, O'Neil becomes 'O''Neil'.
                        Texto = Replace(Texto, Simbolo_Comilla, Simbolo_Comilla & Simbolo_Comilla)
                        If Listado Then
                            ' In listing mode, dates go through Construct with type "F" for the
                            ' formula, while Cond_Sql still gets a quoted literal.
                            Cond = Cond + Construct(Texto, "{" & Fic & "." & Campo & "}", "F", True)
                            Cond_Sql = Cond_Sql & " AND " & Campo & " = " & Simbolo_Comilla & Texto & Simbolo_Comilla
                        Else
                            Cond = Cond & " AND " & Campo & " = " & Simbolo_Comilla & Texto & Simbolo_Comilla
                        End If
                    ElseIf Campo_Texto = "System.String" Then
                        If Nada(Texto, False) Then Texto = ""
                        Texto = Replace(Texto, Simbolo_Comilla, Simbolo_Comilla & Simbolo_Comilla)
                        If Listado Then
                            Cond = Cond & " AND {" & Fic & "." & Campo & "} = " & Simbolo_Comilla & Texto & Simbolo_Comilla
                            Cond_Sql = Cond_Sql & " AND " & Campo & " = " & Simbolo_Comilla & Texto & Simbolo_Comilla
                        Else
                            Cond = Cond & " AND " & Campo & " = " & Simbolo_Comilla & Texto & Simbolo_Comilla
                        End If
                    Else
                        ' An empty numeric key becomes 0. In listing mode the comma is turned into
                        ' a point for the formula, so "1,5" is written as 1.5 in Cond. Cond_Sql
                        ' and non-listing mode use Valor_Str instead.
                        If Nada(Texto, False) Then Texto = "0"
                        If Listado Then
                            Texto = Replace(Texto, ",", ".")
                            Cond = Cond & " AND {" & Fic & "." & Campo & "} = " & Texto
                            Cond_Sql = Cond_Sql & " AND " & Campo & " = " & Valor_Str(Texto)
                        Else
                            Cond = Cond & " AND " & Campo & " = " & Valor_Str(Texto)
                        End If
                    End If
                End If
            End If
        Next
        ' Every term was appended with a leading " AND ", so both strings start with that
        ' connector before Quita_And is applied.
        Cond = Quita_And(Cond)
        Cond_Sql = Quita_And(Cond_Sql)

        ' This applies only in listing mode: when no key has a value, the listing gets no key
        ' filter at all. In edit mode, empty keys still produce terms such as CAMPO = '' or CAMPO
        ' = 0.
        If Ninguna_Clave_Informada And Listado Then
            Cond = ""
            Cond_Sql = ""
        End If

        Cond = Trim(Cond)
        Cond_Sql = Trim(Cond_Sql)
    End Sub

    ''' <summary>
    ''' Builds the edit-mode condition with double-quote delimiters and stores it in Select_Actual.
    ''' It then asks Fic for one row. The result is True only when Sql_Sel_Dr returns "SI".
    ''' </summary>
    Private Function Existe_Clave() As Boolean
        Dim Cond As String = ""
        Dim Cond_Sql As String = ""
        Dim Campo_Sel As String = ""

        Condicion_Clave(False, Cond, Cond_Sql, Campo_Sel, False)
        ' Select_Actual keeps the condition even when the lookup finds no row.
        Select_Actual = Cond

        ' Comprobación de existencia:
        If Sql_Sel_Dr("SELECT TOP 1 'SI' FROM " & Fic & " WHERE " & Cond, Cnn) = "SI" Then
            Existe_Clave = True
        Else
            Existe_Clave = False
        End If
    End Function

    ''' <summary>
    ''' Does the same existence check for grid Grid_Num. It uses the unique columns of Campos_Grid
    ''' and the table Grid(Grid_Num).Fic, but still reads the values from the form text boxes by
    ''' column name. The condition is also stored in Select_Actual.
    ''' </summary>
    Private Function Existe_Clave_Grid(ByVal Grid_Num As Int16) As Boolean
        Dim Campo As String
        Dim Cond As String = ""
        Dim Cond_Sql As String = ""
        Dim Texto As String
        Dim I As Int16

        For I = 0 To Campos_Grid(Grid_Num).Columns.Count - 1
            Campo = Campos_Grid(Grid_Num).Columns(I).ColumnName
            If Campos_Grid(Grid_Num).Columns(Campo).Unique Then
                If Cond = "" Then
                    Cond = Campo
                End If
                Texto = Me.Texto(Campo).Text
                Select Case Campos_Grid(Grid_Num).Columns(Campo).DataType.ToString
                    Case "System.String"
                        If Nada(Texto, False) Then Texto = ""
                        Texto = Replace(Texto, Chr(34), Chr(34) & Chr(34))
                        Cond_Sql = Cond_Sql & " AND " & Campo & " = " & Chr(34) & Texto & Chr(34)
                    Case "System.Double", "System.Int32", "System.Int16", "System.Single", "System.Decimal", "System.Byte"
                        ' Non-numeric or empty text becomes 0, so "abc" gives CAMPO = 0. Numbers
                        ' are written exactly as typed, without Valor_Str.
                        If Not IsNumeric(Texto) Or Nada(Texto, False) Then Texto = "0"
                        Cond_Sql = Cond_Sql & " AND " & Campo & " = " & Texto
                    ' Any other type, such as a date or a boolean, is quoted like a string with
                    ' double quotes.
                    Case Else
                        If Nada(Texto, False) Then Texto = ""
                        Texto = Replace(Texto, Chr(34), Chr(34) & Chr(34))
                        Cond_Sql = Cond_Sql & " AND " & Campo & " = " & Chr(34) & Texto & Chr(34)
                End Select
            End If
        Next
        Cond_Sql = Quita_And(Cond_Sql)
        Select_Actual = Cond_Sql

        If Sql_Sel_Dr("SELECT TOP 1 'SI' FROM " & Grid(Grid_Num).Fic & " WHERE " & Cond_Sql, Cnn) = "SI" Then
            Existe_Clave_Grid = True
        Else
            Existe_Clave_Grid = False
        End If
    End Function

    ''' <summary>
    ''' Returns True only when every unique column of the grid has an empty text box; one filled key
    ''' makes it False. A grid with no unique columns also gives True.
    ''' </summary>
    Private Function Clave_Grid_Vacia(ByVal Grid_Num As Int16) As Boolean
        Dim Campo As String
        Dim I As Int16

        Clave_Grid_Vacia = True

        For I = 0 To Campos_Grid(Grid_Num).Columns.Count - 1
            Campo = Campos_Grid(Grid_Num).Columns(I).ColumnName
            If Campos_Grid(Grid_Num).Columns(Campo).Unique Then
                If Not Nada(Me.Texto(Campo).Text, False) Then
                    Clave_Grid_Vacia = False
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Strips "#" and "@" and adds the "LBL" prefix, then looks the name up through ILbl into MLbl.
    ''' For example, "#CODART@" becomes "LBLCODART". On failure it returns Nothing, and the message
    ''' appears only when Err.Number is 5.
    ''' </summary>
    Private Shadows Function Label(ByVal Nombre As String) As System.Windows.Forms.Label
        Dim Cfg_Nombre As String

        Cfg_Nombre = Replace(Replace(Nombre, "#", ""), "@", "")
        Cfg_Nombre = "LBL" & Cfg_Nombre
        Try
            Label = MLbl(ILbl(Cfg_Nombre))
        Catch e As Exception
            If Err.Number = 5 Then
                MsgBox("<<AVISO>> Fallo en la configuración de labels. El label " & Nombre & " no existe en " & Pantalla, MsgBoxStyle.Critical)
            End If
            Label = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same name normalisation as Label, so both agree on which labels exist. An empty
    ''' name is False without a lookup.
    ''' </summary>
    Public Function Existe_Label(Nombre As String) As Boolean
        If Nombre = "" Then
            Existe_Label = False
        Else
            If ILbl.Contains("LBL" & Replace(Replace(Nombre, "#", ""), "@", "")) Then
                Existe_Label = True
            Else
                Existe_Label = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Resolves a name in one of three ways. With no Pantalla it returns a new, unattached
    ''' MiTextbox. A name containing "!" refers to a grid cell or to the last typed box. Any other
    ''' name is looked up through ITxt into MTxt.
    ''' </summary>
    Public Shadows Function Texto(Nombre As String) As MiTextbox
        Dim Cfg_Nombre As String
        Dim Pos_Punto As Int16

        Cfg_Nombre = Replace(Replace(Nombre, "#", ""), "@", "")
        ' InStr is 1-based, so Pos_Punto is 0 when the name has no "!".
        Pos_Punto = InStr(Cfg_Nombre, "!")

        If Pantalla = "" Then
            Texto = New MiTextbox
            Texto = Texto

        ElseIf Pos_Punto > 0 Then

            Texto = New MiTextbox
            ' "!ULTTXT" returns the last typed text box when Last_Texto_Tecleado is set; otherwise
            ' it returns the blank new box.
            If Nombre = "!ULTTXT" Then
                If Last_Texto_Tecleado <> "" Then
                    Texto = MTxt(ITxt(Last_Texto_Tecleado))
                End If
            Else
                ' For the "GRID!COL" form, the part before "!" goes to Gi and up to 20 characters
                ' after it name the column. For example, "LIN!CODART" becomes Gi("LIN") with
                ' column "CODART". The result is a new box holding the cell text, so setting its
                ' Text changes only that box.
                Texto.Text = Texto_Grd(Gi(Mid$(Cfg_Nombre, 1, Pos_Punto - 1)), Mid$(Cfg_Nombre, Pos_Punto + 1, 20))
            End If

        Else
            Try
                Texto = MTxt(ITxt(Cfg_Nombre))
            Catch e As Exception
                If Err.Number = 5 Then
                    MsgBox("<<AVISO>> Fallo en la configuración de textos. El texto " & Nombre & " no existe en " & Pantalla, MsgBoxStyle.Critical)
                End If
                Texto = Nothing
            End Try
        End If

    End Function

    ''' <summary>
    ''' Removes "@" and then checks Existe_Texto. A missing text returns "" instead of Nothing and
    ''' shows no configuration message.
    ''' </summary>
    Public Function TextoText(ByVal Nombre As String) As String
        Nombre = Replace(Nombre, "@", "")
        If Existe_Texto(Nombre) Then
            TextoText = Texto(Nombre).Text
        Else
            TextoText = ""
        End If
    End Function
    ''' <summary>
    ''' Follows the same pattern for labels: a missing label gives "" and shows no message.
    ''' </summary>
    Public Function LabelText(ByVal Nombre As String) As String
        Nombre = Replace(Nombre, "@", "")
        If Existe_Label(Nombre) Then
            LabelText = Label(Nombre).Text
        Else
            LabelText = ""
        End If
    End Function

    ''' <summary>
    ''' Unlike labels, the key is looked up without any prefix, after stripping "#" and "@".
    ''' </summary>
    Public Function Existe_Texto(Nombre As String) As Boolean
        If Nombre = "" Then
            Existe_Texto = False

        ElseIf ITxt.Contains(Replace(Replace(Nombre, "#", ""), "@", "")) Then
            Existe_Texto = True
        Else
            Existe_Texto = False
        End If
    End Function

    ''' <summary>
    ''' The name is used as given, without the "#" and "@" stripping that Existe_Boton applies. On
    ''' failure it returns Nothing, with a message only for error 5.
    ''' </summary>
    Public Shadows Function Boton(Nombre As String) As MiButton
        Try
            Boton = MBot(IBot(Nombre))
        Catch e As Exception
            If Err.Number = 5 Then
                MsgBox("AVISO: El botón " & Nombre & " no existe.", MsgBoxStyle.Critical)
            End If
            Boton = Nothing
        End Try
    End Function

    Private Function Existe_Boton(Nombre As String) As Boolean
        If Nombre = "" Then
            Existe_Boton = False

        ElseIf IBot.Contains(Replace(Replace(Nombre, "#", ""), "@", "")) Then
            Existe_Boton = True
        Else
            Existe_Boton = False
        End If
    End Function
    Private Function Existe_Combo(Nombre As String) As Boolean
        If Nombre = "" Then
            Existe_Combo = False

        ElseIf ICom.Contains(Replace(Replace(Nombre, "#", ""), "@", "")) Then
            Existe_Combo = True
        Else
            Existe_Combo = False
        End If
    End Function

    ''' <summary>
    ''' Reads the cell in the current row of grid Grid_Num, using the column position found in
    ''' GridDs table 0. An empty table gives "" and any exception gives Nothing.
    ''' </summary>
    Private Function Texto_Grd(ByVal Grid_Num As Int16, Nombre As String) As String
        Dim J As Int16

        Try

            If GridDs(Grid_Num).Tables(0).Rows.Count > 0 Then
                J = GridDs(Grid_Num).Tables(0).Columns.IndexOf(Nombre)
                Texto_Grd = Grid(Grid_Num)(Grid(Grid_Num).CurrentRowIndex, J)
            Else
                Texto_Grd = ""
            End If
        Catch e As Exception
            Texto_Grd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits Acciones with Get_Partes and walks the parts from index 1, so element 0 is never
    ''' examined. A part containing "FUN-ACTLIN" is tested against every sub-code in turn, so one
    ''' part can trigger several routines in the order written here. Most sub-codes run only when
    ''' SqlServer is False.
    ''' </summary>
    Private Sub Procesa_Funciones_ActLin(ByVal Acciones As String, ByVal Ant As DataTable, ByVal Nue As DataTable, ByVal Num_Grid As Int16)
        Dim Partes() As String
        Dim Cad As String
        Dim j As Int16
        Dim Client As Double
        Dim Monedab As Double
        Dim Gto_Aduana As Double
        Dim Dpp As Double
        Dim Dcto_Linea As Double
        Dim Dcto_Pie As Double
        Dim Numero_Regimen As String
        Dim Serie As String
        Dim Vd0 As String
        Dim Fecha_Documento As String
        Dim Facturar_Sobre_Pedido As String

        Partes = Get_Partes(Acciones)

        For j = 1 To UBound(Partes)
            Cad = Partes(j)

            If InStr(Cad, "FUN-ACTLIN") > 0 Then
                If Not SqlServer And InStr(Cad, "ACTLIN-DAS") > 0 Then
                    Version7.ActLin_Pre(Ant, Nue)
                End If

                ' Header values come from text boxes named by a prefix plus Fic. VD0 is optional
                ' and numeric fields go through Valor_00. The party comes from the CLI box.
                If Not SqlServer And InStr(Cad, "ACTLIN-DDC") > 0 Then

                    Numero_Regimen = Texto("NRE" & Fic).Text
                    Serie = Texto("SRE" & Fic).Text

                    If Existe_Texto("VD0" & Fic) Then
                        Vd0 = Texto("VD0" & Fic).Text
                    Else
                        Vd0 = ""
                    End If

                    Fecha_Documento = Texto("FEC" & Fic).Text
                    Client = Valor_00(Texto("CLI" & Fic).Text)
                    Monedab = Valor_00(Texto("MON" & Fic).Text)
                    Dcto_Pie = Valor_00(Texto("DCO" & Fic).Text)
                    Dpp = Valor_00(Texto("DPP" & Fic).Text)
                    Dcto_Linea = Valor_00(Texto("DES" & Fic).Text)
                    Gto_Aduana = Valor_00(Texto("DIE" & Fic).Text)
                    Facturar_Sobre_Pedido = ""
                    Version7.ActLin_Ddc_Ddp_Access(Ant, Nue, True, True, True, True, True, True, True, Numero_Regimen, Serie, Vd0, Fecha_Documento, Client, Monedab, Dcto_Pie, Dpp, Dcto_Linea, Gto_Aduana, Facturar_Sobre_Pedido)
                End If

                ' Mirrors the DDC branch, but the party comes from the PRO box.
                ' Facturar_Sobre_Pedido is set to "M-STO" only on that screen.
                If Not SqlServer And InStr(Cad, "ACTLIN-DDP") > 0 Then
                    Numero_Regimen = Texto("NRE" & Fic).Text
                    Serie = Texto("SRE" & Fic).Text
                    If Existe_Texto("VD0" & Fic) Then
                        Vd0 = Texto("VD0" & Fic).Text
                    Else
                        Vd0 = ""
                    End If

                    Fecha_Documento = Texto("FEC" & Fic).Text
                    Client = Valor_00(Texto("PRO" & Fic).Text)
                    Monedab = Valor_00(Texto("MON" & Fic).Text)
                    Dcto_Pie = Valor_00(Texto("DCO" & Fic).Text)
                    Dpp = Valor_00(Texto("DPP" & Fic).Text)
                    Dcto_Linea = Valor_00(Texto("DES" & Fic).Text)
                    Gto_Aduana = Valor_00(Texto("DIE" & Fic).Text)
                    Facturar_Sobre_Pedido = ""
                    If Pantalla = "M-STO" Then Facturar_Sobre_Pedido = Pantalla
                    Version7.ActLin_Ddc_Ddp_Access(Ant, Nue, True, True, True, True, True, True, True, Numero_Regimen, Serie, Vd0, Fecha_Documento, Client, Monedab, Dcto_Pie, Dpp, Dcto_Linea, Gto_Aduana, Facturar_Sobre_Pedido)
                End If

                If Not SqlServer And InStr(Cad, "ACTLIN-DMO") > 0 Then
                    Version7.ActLin_Dmo(Ant, Nue)
                End If

                ' DCT and DPT call the same routine with "E" and "R" respectively. Both run
                ' whatever the value of SqlServer.
                If InStr(Cad, "ACTLIN-DCT") > 0 Then
                    Version7.ActLin_Ddctc_Ddptc(Ant, Nue, "E", "")
                End If

                If InStr(Cad, "ACTLIN-DPT") > 0 Then
                    Version7.ActLin_Ddctc_Ddptc(Ant, Nue, "R", "")
                End If

                If Not SqlServer And InStr(Cad, "ACTLIN-RTC") > 0 Then
                    Version7.ActLin_Dortc(Ant, Nue)
                End If

                If Not SqlServer And InStr(Cad, "ACTLIN-RTE") > 0 Then
                    Version7.ActLin_Dorte(Ant, Nue)
                End If

                If Not SqlServer And InStr(Cad, "ACTLIN-RTM") > 0 Then
                    Version7.ActLin_Dortm(Ant, Nue)
                End If
            End If
        Next j
    End Sub

    ''' <summary>
    ''' Returns 0 when the form has no tabs, otherwise the selected index. As a result, "no tabs"
    ''' and "first tab" both give 0.
    ''' </summary>
    Private Function Tab_Act() As Int16
        If Tabs = 0 Then
            Tab_Act = 0
        Else
            Tab_Act = Tab.SelectedIndex
        End If
    End Function
End Class
