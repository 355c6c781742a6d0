Namespace My
    ' The application framework: FR_INICIO is the first form; once it closes after a good login
    ' (a failed one ends the program in FR_INICIO_Closing), the user's start screen opens and the
    ' program runs until that screen ends it.
    Partial Friend Class MyApplication
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.EnableVisualStyles = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterAllFormsClose
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Meltavia.FR_INICIO
            AddHandler Me.MainForm.FormClosed, Sub() Abre_Form(Pantalla_Inicial, False, False)
        End Sub
    End Class
End Namespace
