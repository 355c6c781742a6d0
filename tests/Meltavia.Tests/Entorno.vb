Imports System.Reflection

' The program keeps its state in module globals, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: Meltavia.Tests.Vigilante>

''' <summary>
''' Keeps a test from hanging on a dialog that no test answers: a modal window (MsgBox, InputBox ...)
''' still open after 30 seconds is closed with its default answer, and its text goes to the output.
''' </summary>
Public Class Vigilante
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    Private Shared Reloj As Threading.Timer
    Private Shared ReadOnly Vistas As New Dictionary(Of Form, Date)

    Public Overrides Sub Before(ByVal Metodo As MethodInfo)
        If Reloj Is Nothing Then Reloj = New Threading.Timer(AddressOf Mira, Nothing, 1000, 1000)
    End Sub

    Private Shared Sub Mira(ByVal Estado As Object)
        Try
            For Each Ventana As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not Ventana.Modal Then Continue For
                If Not Vistas.ContainsKey(Ventana) Then Vistas(Ventana) = Now
                If Now.Subtract(Vistas(Ventana)).TotalSeconds > 30 Then
                    Vistas.Remove(Ventana)
                    Ventana.BeginInvoke(Sub()
                                            Console.WriteLine("Vigilante: diálogo sin respuesta cerrado: " & Ventana.Text & " " & String.Join(" ", Ventana.Controls.Cast(Of Control).Select(Function(C) C.Text)))
                                            Ventana.Close()
                                        End Sub)
                End If
            Next
        Catch
        End Try
    End Sub
End Class
