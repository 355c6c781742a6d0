Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>The screen that was active when this one was shown; it is active again when this one leaves.</summary>
    Private Pantalla_Anterior As FR_MANT

    ''' <summary>
    ''' Windows activates a screen it shows, and the one below when a screen leaves; Activated then
    ''' runs what the screen was handed (Procesa_Envio) and records it as the screen in use. Where the
    ''' platform activates no window (X with no window manager: there is never an active form), a
    ''' screen activates itself once it stands, and the one it was opened over when it leaves.
    ''' </summary>
    Private Sub FR_MANT_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If ActiveForm IsNot Nothing Then Exit Sub
        If Pantalla_Activa > 0 AndAlso Pantalla_Activa <= UBound(Forms) Then Pantalla_Anterior = Forms(Pantalla_Activa).Panta
        OnActivated(EventArgs.Empty)
    End Sub

    Private Sub FR_MANT_Se_Va(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged, Me.FormClosed
        Dim Anterior As FR_MANT = Pantalla_Anterior
        If (Visible AndAlso TypeOf e IsNot FormClosedEventArgs) OrElse ActiveForm IsNot Nothing OrElse Anterior Is Nothing Then Exit Sub
        Pantalla_Anterior = Nothing
        If Anterior IsNot Me AndAlso Not Anterior.IsDisposed AndAlso Anterior.Visible Then Anterior.OnActivated(EventArgs.Empty)
    End Sub

End Class
