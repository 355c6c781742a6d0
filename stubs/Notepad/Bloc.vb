' Stand-in for Windows Notepad (NOTEPAD <file>), which the program starts to show the report osql
' wrote: one window with the file's text, read only.
Public Module Bloc
    Public Sub Main(ByVal Argumentos() As String)
        Dim Fichero As String = Join(Argumentos, " ")
        Dim Ventana As New Form
        Dim Texto As New TextBox
        Ventana.Text = System.IO.Path.GetFileName(Fichero) & " - Bloc de notas"
        Ventana.Size = New Size(800, 600)
        Texto.Multiline = True
        Texto.ReadOnly = True
        Texto.ScrollBars = ScrollBars.Both
        Texto.Font = New Font(FontFamily.GenericMonospace, 10)
        Texto.Dock = DockStyle.Fill
        If System.IO.File.Exists(Fichero) Then Texto.Text = System.IO.File.ReadAllText(Fichero, System.Text.Encoding.Default)
        Ventana.Controls.Add(Texto)
        Application.Run(Ventana)
    End Sub
End Module
