' Reads a user-chosen .TXT file into the DOCUMENTO text control, then prompts the user to identify
' the scanned document's data there.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    Private Sub Carga_Documento_Escaneado()
        Dim Lec As String
        Dim Fich As String = Buscar_Fic("Documento Escaneado", "*.TXT", AppDrive & "\", "")
        If Existe_fic(Fich, True) Then
            With Texto("DOCUMENTO")
                FileOpen(1, Fich, OpenMode.Input)
                Rarena()
                Do Until EOF(1)
                    Lec = LineInput(1)
                    ' LineInput strips each line's terminator, so CR LF is re-added; new lines are
                    ' appended after any text already present.
                    .Text = .Text + Lec + Chr(13) + Chr(10)
                Loop
                FileClose(1)
                Rnormal()
                MsgBox("Proceda ahora a la identificación de los datos del Documento Escaneado")
                .Focus()
                .SelectionLength = 0
            End With
        End If
    End Sub

End Class
