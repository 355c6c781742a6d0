Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Microsoft.PointOfService
Imports MailKit
Imports MimeKit
Imports System.Windows.Input
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports System.Net.Mail
Imports Azure.Core
Imports System.Runtime.Remoting.Messaging
Imports System.Data.OleDb
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Management
Imports System.ServiceProcess
Imports Microsoft.Graph
Imports Microsoft.Graph.Models
Imports Microsoft.Kiota.Abstractions
Imports System.Net.Http

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths


    Private Sub TabPage_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)


        Dim Lin_Tab As New Pen(Color.Black, 1)
        Dim ctlTabPage As TabPage = CType(sender, TabPage)
        Dim Tab As Short
        Dim fil() As DataRow
        Dim Campos() As String
        Dim Ind As Short
        Dim Col_Ini_X, Col_Ini_Y As Short
        Dim LineSize, LineSizeY As Short

        ' Without a licence, or while the form is closing, nothing is drawn and no tab is hidden.
        If Sin_Licencia = True Or Saliendo = True Then
            Exit Sub
        End If

        Arregla_Captions(False)

        ' Tab is one plus the number in characters 4 and 5 of the page name. A name with "03"
        ' there is tab 4 and is looked up below as "04"; a non-numeric pair gives tab 1.
        Tab = CShort(1 + Val(Mid(ctlTabPage.Name, 4, 2)))
        fil = DsGRA.Tables(0).Select("FRMGRA = '" & Pantalla & "' AND TABGRA = '" & Format(Tab, "00") & "'")
        For Ind = 0 To UBound(fil)
            With fil(Ind)
                Campos = Get_Campos_Coma(.Item("GRAGRA"))
                ' Campos(1) is the shape code. Campos(2) and (3) are the start point; (4) and (5)
                ' are the end point for a line, or width and height for a rectangle.
                If UBound(Campos) > 2 Then
                    Select Case Campos(1)
                        Case "01"
                            ' Linea
                            Lin_Tab.Color = Version7.MiColor(.Item("COLGRA"), "GRAFICOS", Pantalla)
                            ' One pen is reused for every row, so its colour and width are set
                            ' again each time.
                            Lin_Tab.Width = CSng(Val(Resolu(.Item("ANCGRA"), "X", PantaOriginalX, PantaOriginalY, "PENSIZE")))
                            Col_Ini_X = CShort(Val(Campos(2)))
                            Col_Ini_Y = CShort(Val(Campos(3)))
                            LineSize = CShort(Val(Campos(4)))
                            LineSizeY = CShort(Val(Campos(5)))
                            Using Gra_Tab As Graphics = ctlTabPage.CreateGraphics
                                Gra_Tab.DrawLine(Lin_Tab, Resolu(Col_Ini_X, "X", PantaOriginalX, PantaOriginalY, "LINESIZE"), Resolu(Col_Ini_Y, "Y", PantaOriginalX, PantaOriginalY, "LINESIZE"), Resolu(LineSize, "X", PantaOriginalX, PantaOriginalY, "LINESIZE"), Resolu(LineSizeY, "Y", PantaOriginalX, PantaOriginalY, "LINESIZE"))
                            End Using
                        Case "02"
                            ' Rectangulo
                            Lin_Tab.Color = Version7.MiColor(.Item("COLGRA"), "GRAFICOS", Pantalla)
                            Lin_Tab.Width = CSng(Val(Resolu(.Item("ANCGRA"), "X", PantaOriginalX, PantaOriginalY, "PENSIZE")))
                            Col_Ini_X = CShort(Val(Campos(2)))
                            Col_Ini_Y = CShort(Val(Campos(3)))
                            LineSize = CShort(Val(Campos(4)))
                            LineSizeY = CShort(Val(Campos(5)))
                            Using Gra_Tab As Graphics = ctlTabPage.CreateGraphics
                                Gra_Tab.DrawRectangle(Lin_Tab, Resolu(Col_Ini_X, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Col_Ini_Y, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(LineSize, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(LineSizeY, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"))
                                ' The fill is drawn after the outline, so where the two overlap the
                                ' fill covers the outline. It is only drawn when CORGRA is not empty.
                                If Not Nada(.Item("CORGRA"), False) Then
                                    Using Bru_Tab As New SolidBrush(Version7.MiColor(.Item("CORGRA"), "GRAFICOS", Pantalla))
                                        Gra_Tab.FillRectangle(Bru_Tab, Resolu(Col_Ini_X, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(Col_Ini_Y, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(LineSize, "X", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"), Resolu(LineSizeY, "Y", PantaOriginalX, PantaOriginalY, "RECTANGLESIZE"))
                                    End Using
                                End If
                            End Using
                    End Select
                End If
            End With
        Next
        Lin_Tab.Dispose()
        Lin_Tab = Nothing


        ' TabOcultos lists hidden tab numbers between pipes, unpadded, such as "|2|4|". Tab 4
        ' matches "|4|", and the closing pipe keeps tab 1 from matching "|12|". The check runs on
        ' every paint, after the page has been drawn.
        If InStr(TabOcultos, "|" & Tab & "|") <> 0 Then
            ctlTabPage.Hide()
        End If


    End Sub

    Sub FR_Mant_Tecla(Tecla As String)

        ' Enter first runs the action of the last text box. Focus then goes back to that box, or
        ' to Glo_TextoOriginal, before the key is sent. SendKeys goes to whatever has focus, so
        ' this order matters.
        If Tecla = "ENTER" Then
            If Existe_Texto(Ultimo_Txt) Then
                Procesa_Acciones(Texto(Ultimo_Txt).Acd)
            End If
        End If

        If Ultimo_Txt <> "" Then
            Texto(Ultimo_Txt).Focus()
        Else
            If Existe_Texto(Glo_TextoOriginal) Then
                Texto(Glo_TextoOriginal).Focus()
            End If
        End If
        Glo_PulsandoTeclaTACTEC = True
        ' Tecla must be a SendKeys key name, since it is wrapped in braces.
        SendKeys.Send("{" & Tecla & "}")

    End Sub

    Private Sub FR_MANT_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim Borre As Boolean
        Dim Accion, Tecla As String, Cad_Aux, Resultado As String

        Dim Ctrl As Boolean

        ' Reset on every key, so it only holds for the F4 press that set it.
        Ha_Pulsado_F4 = False

        Tecla = ""

        If e.KeyCode = Keys.Escape Then

            ' Si existe la tecla en Teclas pulsamos en ella directamente
            Tecla = "ESC"

            ' Teclas has one column per key name, and its caption holds the action. Only a caption
            ' containing BOT- or FUN- runs here; anything else falls through to the normal Escape
            ' handling.
            If Teclas.Columns.IndexOf(Tecla) <> -1 Then
                Cad_Aux = Teclas.Columns(Tecla).Caption
                If Cad_Aux <> "" Then
                    If InStr(Cad_Aux, "BOT-") > 0 Or InStr(Cad_Aux, "FUN-") > 0 Then
                        Procesa_Acciones(Cad_Aux)
                        Cancela_Accion = False
                        Exit Sub
                    End If
                End If
            End If

            ' No estamos en altas ni en modificaciones
            If Es_Alta = False And Es_Modi = False Then

                If Existe_Boton("HER-SAL") Then
                    With Boton("HER-SAL")
                        Dim MEstadoSalida As Boolean = False
                        ' A hidden exit button still counts when not on a PDA and the first two
                        ' characters of its Botones caption differ from Tab_Act() + 1.
                        If .Visible = False And Glo_Pda = False AndAlso Val(Mid(Botones.Columns(.Nombre).Caption, 1, 2)) <> Tab_Act() + 1 Then
                            MEstadoSalida = True
                        End If
                        If (.Visible Or Glo_Pda Or MEstadoSalida) And .Enabled = True Then
                            If Estaba_En_Lista = False Then
                                Boton_Click(Boton("HER-SAL"), e)
                            Else
                                Cad_Aux = Cadena(Fila_Frm(0).Item("ACIFRM"))
                                If Cad_Aux <> "" Then
                                    If (Glo_Desarrollo Or Glo_DesarrolloBraletro) And Depura_Fic = True Then
                                        Depura("     PROCESA ACCIONES CLOSING: " & Cad_Aux, False)
                                    End If
                                    Procesa_Acciones(Cad_Aux)
                                End If
                                ' Screens listed in Pantallas_Ram with an IdPantalla other than -1
                                ' are hidden or minimised rather than finalised, so they stay
                                ' loaded. SUALF and FRAYCAR get minimised.
                                If Pantalla_En_Lista(Pantallas_Ram, Pantalla) And IdPantalla <> -1 Then
                                    If Not Empresa("SUALF") And Not Empresa("FRAYCAR") Then
                                        Me.Visible = False
                                    Else
                                        Me.WindowState = FormWindowState.Minimized
                                    End If

                                Else
                                    Me.Close()
                                End If
                            End If
                            ' Leaving the initial screen ends the whole application. No_Te_Salgas2
                            ' stops that once and is then cleared, so the next exit ends it.
                            If Pantalla = Pantalla_Inicial Then
                                If No_Te_Salgas2 = False Then
                                    End
                                Else
                                    No_Te_Salgas2 = False
                                End If
                            End If
                        End If
                    End With
                Else

                    If Pantalla_En_Lista(Pantallas_Ram, Pantalla) And IdPantalla <> -1 Then
                        Me.WindowState = FormWindowState.Minimized
                    Else
                        ' Saliendo is set before Close so that TabPage_Paint stops drawing while
                        ' the form closes.
                        Saliendo = True
                        Me.Close()
                    End If
                End If
            Else
                ' Estamos en altas o modificaciones
                ' Pulsamos el boton cancelar
                Boton("HER-CAN").PerformClick()
            End If
        Else
            Dim Es_Tab As Boolean = False
            ' Top-row 1 to 9 are KeyValue 49 to 57 and numpad 1 to 9 are KeyData 97 to 105. Zero
            ' is not included. Because KeyData carries the modifier bits, a numpad digit held with
            ' Ctrl, Alt or Shift fails the second test.
            If e.KeyValue >= Asc("1") And e.KeyValue <= Asc("9") Or
               e.KeyData >= 97 And e.KeyData <= 105 Then

                Tecla = e.KeyCode.ToString
                ' Turns "D3" and "NumPad3" into "3", so both rows share one Teclas column.
                Tecla = Replace(Replace(UCase(Tecla), "NUMPAD", ""), "D", "")
                ' A digit with a non-empty Teclas entry runs that action below instead of
                ' switching tab.
                If Teclas.Columns.IndexOf(Tecla) <> -1 Then
                    If Not Nada(Teclas.Columns(Tecla).Caption, False) Then
                        Es_Tab = True
                    End If
                End If
                If Es_Tab = False Then
                    Activa_Tab_Tecla(e.KeyValue)
                End If

            End If

            If e.KeyValue >= Asc("A") And e.KeyValue <= Asc("Z") OrElse Es_Tab = True Then

                ' Pulsar una tecla fea y que en el fichero de accesos existe
                ' la incluyo aquí para que se ejecute directamente la acción
                If Es_Tab = False Then
                    Tecla = e.KeyCode.ToString
                End If
                ' FECHA : 10/02/2023
                ' Le añado si está vacía que no lo ejecute



                If Teclas.Columns.IndexOf(Tecla) <> -1 Then
                    Cad_Aux = Teclas.Columns(Tecla).Caption
                    If Cad_Aux <> "" Then
                        If InStr(Cad_Aux, "BOT-") > 0 Or InStr(Cad_Aux, "FUN-") > 0 Then
                            Procesa_Acciones(Cad_Aux)
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' This runs for any key held with a modifier, not only F1 to F12. Shift+A is looked up
            ' as "MAY+A" when the letter lookup above did not return.
            If (e.KeyCode >= Keys.F1 And e.KeyCode <= Keys.F12) Or e.Alt Or e.Control Or e.Shift Or Ctrl = True Then
                ' Pulsamos una tecla función o una combinación de la misma
                Tecla = e.KeyCode.ToString

                ' Ctrl and Alt together count as AltGr. Otherwise each prefix goes in front of
                ' what is already there, so Ctrl+Shift+F5 becomes "MAY+CTR+F5" and
                ' Ctrl+Alt+Shift+F5 becomes "MAY+ALT+CTR+F5". Teclas columns must be named in that
                ' order.
                If e.Modifiers = (Keys.Control Or Keys.Alt) Then
                    Tecla = "ALTGR+" & Tecla
                Else
                    If e.Control Then
                        Tecla = "CTR+" & Tecla
                    End If

                    If e.Alt Then
                        Tecla = "ALT+" & Tecla
                    End If

                    If e.Shift Then
                        Tecla = "MAY+" & Tecla
                    End If
                End If


                If Teclas.Columns.IndexOf(Tecla) <> -1 Then
                    Cad_Aux = Teclas.Columns(Tecla).Caption

                    ' This is the action tester, and it only runs if Teclas has a column for this
                    ' key. Outside development it asks once for the daily service key. Pru_Accion
                    ' then keeps the last action for the life of the form, so later presses skip
                    ' the key and preload that action.
                    If Tecla = "ALT+F1" Or Tecla = "ALTGR+F1" Then

                        If Glo_Desarrollo = True Or Glo_DesarrolloBraletro = True Then
                            ' Me piden que para explorar en Braletro 12 SH y ST, que después de hacer el algoritmo lo preguntemos, aquí lo quito de lo desarrollo.
                            If Glo_Desarrollo = True Then
                                If Pru_Accion = "" Then Pru_Accion = "(FUN-PRUEBAS001=)"
                            Else
                                If Pru_Accion = "" Then Pru_Accion = "(FUN-XXXXXXXXXX=)"
                            End If
                        Else
                            If Pru_Accion = "" Then
                                If Version7.Clave_Diaria("Indique clave servicio técnico") = False Then
                                    Exit Sub
                                Else
                                    Pru_Accion = "(FUN-XXXXXXXXXX=)"
                                End If
                            End If
                        End If


                        No_Hagas_Activated = True
                        Cancela_Bot = False
                        Fila_Comun = Nothing
                        Fila_Comu2 = Nothing
                        ' Paso las ACTIONES como variable para que se vayan rellenando ahí.
                        Procesa_Funcion("(FUN-ABRE-PANTA=U-CFG-ACC|(FUN-ASIGNACION=ACCIONES|" & Pru_Accion & ")" &
                                        "(FUN-PREP-ENVIO=" & Pantalla & "|U-CFG-ACC|0|Comm_UCFGACC|ACCIONES)|SI|MODAL)")
                        ' The modal screen returns the edited action in Comm_UCFGACC. A function
                        ' action gets its closing bracket back. An empty result clears Pru_Accion,
                        ' so nothing runs below.
                        If Not Nada(Comm_UCFGACC, False) Then
                            If InStr(Comm_UCFGACC, "FUN-") > 0 Then
                                Pru_Accion = Comm_UCFGACC & ")"
                            Else
                                Pru_Accion = Comm_UCFGACC
                            End If
                        Else
                            Pru_Accion = ""
                        End If
                        Cad_Aux = Pru_Accion

                        If InStr(Pru_Accion, "TOTALESDO1") > 0 Then
                            Comm_Par6 = "RECALCULA SI O SI"
                        End If
                    End If

                    ' Text without BOT- or FUN- is treated as fields to translate. The result is
                    ' shown only for the tester keys.
                    If Cad_Aux <> "" Then
                        If InStr(Cad_Aux, "BOT-") > 0 Or InStr(Cad_Aux, "FUN-") > 0 Then
                            Resultado = Procesa_Acciones(Cad_Aux)
                            Cancela_Accion = False
                        Else
                            Resultado = Traduce_Campos(Cad_Aux, False)
                        End If
                        If (Tecla = "ALTGR+F1" Or Tecla = "ALT+F1") And Not Nada(Resultado, False) Then
                            MsgBox("Resultado : " & Resultado, MsgBoxStyle.Information + MsgBoxStyle.SystemModal)
                        End If
                        ' Util para visualizar el error que provoca el Shift+F12 en altas personales 
                        If e.Shift Then
                            ' With Shift held, the action has run but the key keeps going through
                            ' the code below, and KeyPress drops the character this same press
                            ' produces. Without Shift the press ends here.
                            Ha_Procesado_Tecla = True
                        Else
                            Exit Sub
                        End If

                    End If
                End If
            End If

            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.I
                        If Existe_Boton("HER-IM1") Then
                            With Boton("HER-IM1")
                                If .Visible = True And .Enabled = True Then
                                    Boton("HER-IM1").PerformClick()
                                End If
                            End With
                        End If
                    Case Keys.O
                        If Existe_Boton("HER-IM2") Then
                            With Boton("HER-IM2")
                                If .Visible = True And .Enabled = True Then
                                    Boton("HER-IM2").PerformClick()
                                End If
                            End With
                        End If
                    Case Keys.P
                        If Existe_Boton("HER-IMP") Then
                            With Boton("HER-IMP")
                                If .Visible = True And .Enabled = True Then
                                    Boton("HER-IMP").PerformClick()
                                End If
                            End With
                        End If
                End Select
            End If

            ' This switch sees the plain key code. A modified F key with no Teclas entry of its
            ' own, such as Shift+F7, still fires the plain key's button.
            If True Then
                Select Case e.KeyCode
                    Case Keys.F1
                        Accion = ""
                        If Existe_Boton("HER-AYU") Then
                            Accion = Boton("HER-AYU").Acc
                        End If
                        If Accion <> "" Then
                            Ayuda(Accion)
                        End If
                    Case Keys.F4
                        ' Alt+F4 returns at once, so it never acts as search.
                        If e.Alt Then
                            Exit Sub
                        End If
                        ' Buscar
                        If Existe_Boton("HER-BUS") Then
                            With Boton("HER-BUS")
                                If .Visible = True And .Enabled = True Then
                                    ' Tengo ACCION
                                    Boton_Click(Boton("HER-BUS"), e)
                                    Borre = True
                                End If
                            End With
                        End If
                        ' Without a usable search button, F4 opens the lookup for the current text
                        ' box. Button names are tried in this order and the first that exists
                        ' wins: C_, AB, ABR with the full name, ABR with the first 7 characters,
                        ' ABRE- with the first 3, then AB with the first 6. Only after that is a
                        ' combo dropped down.
                        If Borre = False Then
                            ' Esta F4 es para desplegar combos
                            ' si esta en un TEXTO pulsamos 
                            If Existe_Texto(Ultimo_Txt) Then

                                ' Set before the click so the handler can tell it came from F4. It
                                ' is reset at the start of every key.
                                Ha_Pulsado_F4 = True
                                If Existe_Boton("C_" & Ultimo_Txt) Then
                                    Boton("C_" & Ultimo_Txt).PerformClick()
                                Else
                                    If Existe_Boton("AB" & Ultimo_Txt) Then
                                        Boton("AB" & Ultimo_Txt).PerformClick()
                                    Else
                                        If Existe_Boton("ABR" & Ultimo_Txt) Then
                                            Boton("ABR" & Ultimo_Txt).PerformClick()
                                        ElseIf Existe_Boton("ABR" & Mid(Ultimo_Txt, 1, 7)) Then
                                            Boton("ABR" & Mid(Ultimo_Txt, 1, 7)).PerformClick()
                                        ElseIf Existe_Boton("ABRE-" & Mid(Ultimo_Txt, 1, 3)) Then
                                            Boton("ABRE-" & Mid(Ultimo_Txt, 1, 3)).PerformClick()
                                        ElseIf Existe_Boton("AB" & Mid(Ultimo_Txt, 1, 6)) Then
                                            Boton("AB" & Mid(Ultimo_Txt, 1, 6)).PerformClick()
                                        Else

                                            If Existe_Combo(Ultimo_Txt) = True Then
                                                ' ICom maps a text name to its index in MCom. The
                                                ' combo must have focus before F4 is sent, since
                                                ' SendKeys goes to the focused control.
                                                MCom(CInt(ICom.Item(Ultimo_Txt))).Focus()
                                                SendKeys.Send("{F4}")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If


                    Case Keys.F5
                        Borre = False
                        ' Acepto
                        If Existe_Boton("HER-ACE") Then
                            With Boton("HER-ACE")
                                If .Visible = True And .Enabled = True Then
                                    Borre = True
                                    Boton_Click(Boton("HER-ACE"), e)
                                End If
                            End With
                        End If
                        ' With no usable accept button and outside add or modify mode, F5
                        ' refreshes the data.
                        If Borre = False Then
                            ' Si estaba alta o modificacion que me salga
                            If Es_Modi = False And Es_Alta = False Then
                                Procesa_Funcion("(FUN-REFRES-DAT=")
                            End If
                        End If
                    Case Keys.F6

                        If Existe_Boton("HER-CAN") Then
                            With Boton("HER-CAN")
                                If .Visible = True And .Enabled = True Then
                                    Boton_Click(Boton("HER-CAN"), e)
                                End If
                            End With
                        End If
                    Case Keys.F7
                        If Existe_Boton("HER-ALT") Then
                            With Boton("HER-ALT")
                                If .Visible = True And .Enabled = True Then
                                    Boton_Click(Boton("HER-ALT"), e)
                                End If
                            End With
                        End If
                    Case Keys.F8
                        If Existe_Boton("HER-BAJ") Then
                            With Boton("HER-BAJ")
                                If .Visible = True And .Enabled = True Then
                                    Boton_Click(Boton("HER-BAJ"), e)
                                End If
                            End With
                        End If
                    Case Keys.F9
                        If Existe_Boton("HER-MOD") Then
                            With Boton("HER-MOD")
                                If .Visible = True And .Enabled = True Then
                                    Boton_Click(Boton("HER-MOD"), e)
                                End If
                            End With
                        End If
                    Case Keys.F10
                        If Existe_Boton("HER-GRA") Then
                            With Boton("HER-GRA")
                                If .Visible = True And .Enabled = True Then
                                    Boton_Click(Boton("HER-GRA"), e)
                                End If
                            End With
                        End If

                    Case Keys.F12
                        ' F12 es envío
                        If Existe_Boton("HER-ENV") And Enviable = True Then
                            With Boton("HER-ENV")
                                If .Visible = True And .Enabled = True Then
                                    Boton_Click(Boton("HER-ENV"), e)
                                End If
                            End With
                        End If

                End Select
            End If

        End If


        ' El enter es igual que hacer click sobre el boton aceptar
        If e.KeyCode = Keys.Enter Then

            ' On U-CAL, and on a screen asked for a value with no list to pick it from (its help
            ' line says "F12 o Enter"), Enter always presses the send button, and the ENTER entry
            ' in Teclas is not consulted.
            If Pantalla = "U-CAL" OrElse (Enviable AndAlso Not Hay_Lista AndAlso Existe_Boton("HER-ENV")) Then
                Boton("HER-ENV").PerformClick()
            Else
                Tecla = "ENTER"
                If Teclas.Columns.IndexOf(Tecla) <> -1 Then
                    Cad_Aux = Teclas.Columns(Tecla).Caption
                    If Cad_Aux <> "" Then
                        If InStr(Cad_Aux, "BOT-") > 0 Or InStr(Cad_Aux, "FUN-") > 0 Then
                            Procesa_Acciones(Cad_Aux)
                            Cancela_Accion = False
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        ' El + y el - cambian de registro
        If (e.KeyCode = Keys.Add Or e.KeyCode = Keys.Oemplus) Then
            ' El boton es el +
            If Existe_Boton("HER-SIG") Then
                ' + and - from either the numpad or the main keyboard only move between records
                ' when no text box is current or the current one is read-only. This lets them
                ' still be typed into editable fields.
                If Boton("HER-SIG").Enabled = True Then
                    If Ultimo_Txt = "" Then
                        Boton("HER-SIG").PerformClick()
                    Else
                        ' FECHA : 09/06/2021
                        If Texto(Ultimo_Txt).ReadOnly Then
                            Boton("HER-SIG").PerformClick()
                        End If
                    End If
                End If
            End If
        End If
        If (e.KeyCode = Keys.Subtract Or e.KeyCode = Keys.OemMinus) Then
            ' El boton es el -
            If Existe_Boton("HER-ANT") Then
                If Boton("HER-ANT").Enabled = True Then
                    If Ultimo_Txt = "" Then
                        Boton("HER-ANT").PerformClick()
                    Else
                        ' FECHA : 09/06/2021
                        If Texto(Ultimo_Txt).ReadOnly Then
                            Boton("HER-ANT").PerformClick()
                        End If
                    End If
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Tab between text boxes is done by Busca_Txt, one step forward or back. The base handling
    ''' only runs when no text box is current.
    ''' </summary>
    Protected Overrides Function ProcessTabKey(forward As Boolean) As Boolean
        Dim ret As Boolean
        If Existe_Texto(Ultimo_Txt) Then
            If forward Then
                Busca_Txt(Ultimo_Txt, 1)
            Else
                Busca_Txt(Ultimo_Txt, -1)
            End If
        Else
            ret = MyBase.ProcessTabKey(forward)
        End If

        ' Always True, so the key counts as handled whichever branch ran.
        Return True
    End Function

    Private Sub FR_MANT_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        If Esperando_RS232 = True AndAlso Empresa("CPUCHE") AndAlso e.KeyChar = "I" Then
            Esperando_RS232 = False
            Cierra_Com1()
            e.Handled = True
            If Pantalla = "M-CAC" Or Pantalla = "M-CFC" Then
                Boton("N_ETIPESO").Enabled = True
            End If

        End If


        ' Hay que bloquear los tabuladores
        If Asc(e.KeyChar) = 9 Then
            e.Handled() = True
        End If
        ' One-shot flag set in KeyDown after a Shift shortcut ran. It drops the character of that
        ' press and is cleared, so the next key types normally.
        If Ha_Procesado_Tecla = True Then
            Ha_Procesado_Tecla = False
            SendKeys.Send("")
            e.Handled = True
        End If


        ' Si el segundero esta parado cada pulsación es un segundo parado
        If BloqueoSegundos <> 0 Then


            ' The password screen itself and U-MENSTAC are left out, so typing there never reopens
            ' the prompt. A BloqueoSegundos of zero turns the whole check off.
            If Pantalla <> "U-USUPAS" And Pantalla <> "U-MENSTAC" Then
                ' CInt rounds to the nearest whole second, so with BloqueoSegundos = 300 a pause
                ' of 299.6 seconds already counts as 300 and asks for the password.
                If CInt((Date.Now - UltimoSegundoTecleado).TotalSeconds) >= BloqueoSegundos Then
                    e.Handled = True
                    Pide_Empleado_Password()
                End If
            End If

        End If
        ' Only keys that raise KeyPress reset the idle clock, so F keys and other non-character
        ' keys do not count. The time is stamped after the password prompt returns, so the wait
        ' starts again from then.
        UltimoSegundoTecleado = Date.Now


    End Sub


End Class
