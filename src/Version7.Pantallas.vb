''' <summary>The registry of open screens' states, and the file chooser screens use.</summary>
Partial Module Version7

    ''' <summary>Records the state of the screen in slot IdPantalla: "-" browsing, "M" adding or modifying,
    ''' "X" closed (a closed touch keyboard is no longer the registered one, Glo_PantaTacTec).</summary>
    Public Sub Cambia_Estado_Pantalla(ByVal IdPantalla As Short, ByVal Estado As String)
        If IdPantalla < 1 OrElse IdPantalla > UBound(Forms) Then Exit Sub
        Forms(IdPantalla).Estado = Estado
        If Estado = "X" Then Forms(IdPantalla).Panta = Nothing
        If Estado = "X" And IdPantalla = Glo_PantaTacTec Then Glo_PantaTacTec = 0
    End Sub

    ''' <summary>
    ''' True when the program may end: no open screen is adding or modifying a record. Otherwise it
    ''' names the first such screen and brings it forward.
    ''' </summary>
    Public Function Check_Pantallas() As Boolean
        For I As Integer = 1 To UBound(Forms)
            If Forms(I).Panta IsNot Nothing AndAlso Forms(I).Estado = "M" Then
                MsgBox("Pulse Grabar o Cancelar en la pantalla " & Forms(I).Nombre & " antes de salir", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)
                Forms(I).Panta.Activate()
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>Lets the user choose a file of type Tipo (pattern Patron) from Carpeta; returns its path or "".</summary>
    Public Function Buscar_Fic(ByVal Tipo As String, ByVal Patron As String, ByVal Carpeta As String, ByVal Titulo As String) As String
        Using Dialogo As New OpenFileDialog
            Dialogo.Filter = Tipo & "|" & Patron
            Dialogo.InitialDirectory = Carpeta
            If Titulo <> "" Then Dialogo.Title = Titulo
            If Dialogo.ShowDialog() = DialogResult.OK Then Return Dialogo.FileName
        End Using
        Return ""
    End Function

End Module
