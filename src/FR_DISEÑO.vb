''' <summary>
''' Design mode (Glo_Diseño): the editor of the object last chosen on a screen. It shows that
''' object's properties so they can be read and changed while the screen is open.
''' </summary>
Public Class FR_DISEÑO
    Inherits System.Windows.Forms.Form

    Private ReadOnly Propiedades As New PropertyGrid

    Public Sub New()
        Me.Text = "Diseño"
        Me.Size = New Size(320, 480)
        Me.StartPosition = FormStartPosition.Manual
        Me.TopMost = True
        Propiedades.Dock = DockStyle.Fill
        Me.Controls.Add(Propiedades)
    End Sub

    ''' <summary>Shows object Nombre (e.g. "TXTCODCLI") of screen Pantalla in the editor.</summary>
    Public Sub Activa_Objeto(ByVal Pantalla As String, ByVal IdPantalla As Short, ByVal Nombre As String, ByVal Objeto As Object, ByVal Tamx As Short, ByVal Tamy As Short, ByVal EstFrm As String)
        Me.Text = "Diseño " & Pantalla & " (" & IdPantalla & ") " & Nombre & "  " & Tamx & "x" & Tamy & IIf(EstFrm = "", "", " " & EstFrm)
        Propiedades.SelectedObject = Objeto
        If Not Me.Visible Then Me.Show()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' The editor is shared by every screen: closing it only hides it.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
