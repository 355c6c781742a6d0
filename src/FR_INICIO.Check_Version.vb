Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Brings the open company's database up to this program's version. Open_Version reads the stored
    ''' version (and settles a version left marked X by an interrupted step); then each step
    ''' Version_n_(n+1) runs in order, from the stored number to the last step this form holds. A step
    ''' this program lacks is passed over by moving MiVersion on in memory, since every step works out
    ''' its numbers from MiVersion: the next step stores the X mark and the new version. A step that
    ''' stops before its end (its version not reached) ends the upgrade there. Comprobando_Version
    ''' stays set while the steps run; Iniciando7, which the first steps set so that a database made
    ''' from scratch goes through every step, is back as it was when they end. In the summary company
    ''' RESUMEN an upgrade ends by making its summary views again (Version8.Crea_Views_Resumen).
    ''' </summary>
    Public Sub Check_Version()
        Dim No_Existia As Boolean
        Dim Pasos As New List(Of String)
        Dim Ultimo As Integer
        Dim Numero As Integer
        Dim Desde As Integer
        Dim Nombre As String
        Dim Iniciando_Antes As Boolean = Iniciando7

        For Each Metodo As System.Reflection.MethodInfo In Me.GetType().GetMethods()
            If Metodo.Name Like "Version_*_*" And Metodo.GetParameters().Length = 0 Then
                Pasos.Add(UCase(Metodo.Name))
                Ultimo = Math.Max(Ultimo, CInt(Val(Mid(Metodo.Name, InStrRev(Metodo.Name, "_") + 1))))
            End If
        Next

        Open_Version(No_Existia)
        Desde = CInt(Val(Mid(MiVersion, 3)))
        Comprobando_Version = True
        Try
            For Numero = Desde To Ultimo - 1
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
            ' A summary company (RESUMEN) shows the tables of the companies EMP.RESEMP lists through views
            ' that name every column they had; after an upgrade those views are made again.
            If SqlServer And Val(Mid(MiVersion, 3)) > Desde And Glo_EmpDir = "RESUMEN" Then Version8.Crea_Views_Resumen()
        Finally
            Comprobando_Version = False
            Iniciando7 = Iniciando_Antes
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
