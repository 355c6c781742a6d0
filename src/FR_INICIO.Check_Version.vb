Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Brings the open company's database up to this program's version. Open_Version reads the stored
    ''' version (and settles a version left marked X by an interrupted step); then each step
    ''' Version_n_(n+1) runs in order, from the stored number to the last step this form holds. A step
    ''' this program lacks is passed over by moving MiVersion on in memory, since every step works out
    ''' its numbers from MiVersion: the next step stores the X mark and the new version. A step that
    ''' stops before its end (its version not reached) ends the upgrade there. Comprobando_Version
    ''' stays set while the steps run.
    ''' </summary>
    Public Sub Check_Version()
        Dim No_Existia As Boolean
        Dim Pasos As New List(Of String)
        Dim Ultimo As Integer
        Dim Numero As Integer
        Dim Nombre As String

        For Each Metodo As System.Reflection.MethodInfo In Me.GetType().GetMethods()
            If Metodo.Name Like "Version_*_*" And Metodo.GetParameters().Length = 0 Then
                Pasos.Add(UCase(Metodo.Name))
                Ultimo = Math.Max(Ultimo, CInt(Val(Mid(Metodo.Name, InStrRev(Metodo.Name, "_") + 1))))
            End If
        Next

        Open_Version(No_Existia)
        Comprobando_Version = True
        Try
            For Numero = CInt(Val(Mid(MiVersion, 3))) To Ultimo - 1
                Nombre = "Version_" & Format(Numero, "00") & "_" & Format(Numero + 1, "00")
                If Pasos.Contains(UCase(Nombre)) Then
                    CallByName(Me, Nombre, CallType.Method)
                    ' A step that stops before its end leaves its X mark and MiVersion where it was:
                    ' the steps after it wait for the next login.
                    If Val(Mid(MiVersion, 3)) <> Numero + 1 Then Exit For
                Else
                    MiVersion = Mid(MiVersion, 1, 2) & Format(Numero + 1, "000")
                End If
            Next
        Finally
            Comprobando_Version = False
        End Try
    End Sub

    ''' <summary>
    ''' Ends the program when an upgrade step fails, telling which step and why. The stored version
    ''' keeps the step's X mark, so the next start offers to run the step again (Open_Version).
    ''' </summary>
    Public Sub Salir_Error(ByVal Mensaje As String)
        MsgBox("AVISO: Error en la actualización de la base de datos " & Glo_Catalogo & vbCr & Mensaje, MsgBoxStyle.Critical)
        End
    End Sub

End Class
