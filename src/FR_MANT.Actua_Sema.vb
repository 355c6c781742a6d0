' Refreshes the semaphore indicators on a screen and deletes three folders under zact7, emptying
' each with Kill before RmDir.
Imports Meltavia.Formularios
Imports Meltavia.Funciones_Comunes_V11
Imports Meltavia.Funciones_Version_7
Imports Meltavia.My.Resources
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.FileIO.FileSystem


Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    Private Sub Actua_Sema()
        '''''''' ACTUALIZA EL SEMAFORO CUANDO VUELVE A LA PANTALLA PRINCIPAL

        Dim Pant As Short
        Try
            ' Error number 5 from this lookup means no initial screen is found, so -1 is recorded
            ' and nothing is refreshed.
            Pant = CShort(IForm(Pantalla_Inicial))
        Catch ex As Exception
            If Err.Number = 5 Then
                Pant = -1
            End If
        End Try

        ' If the initial screen has no ACTUASEM button but this form does, this form's screen is
        ' refreshed instead.
        If Pant <> -1 AndAlso Not Forms(Pant).Panta.Existe_Boton("ACTUASEM") And Existe_Boton("ACTUASEM") Then
            Pant = IdPantalla
        End If

        If Pant <> -1 Then
            Forms(Pant).Panta.Actualiza_Semaforos()
        End If
    End Sub
    Private Sub Borra_Zact7()
        ' Errors are ignored so a missing file or folder does not stop the remaining deletions.
        On Error Resume Next
        Kill(Glo_PathSinEmp & "zact7\ayuda-7\*.*")
        RmDir(Glo_PathSinEmp & "zact7\ayuda-7")

        Kill(Glo_PathSinEmp & "zact7\braletro-s7\*.*")
        RmDir(Glo_PathSinEmp & "zact7\braletro-s7")

        Kill(Glo_PathSinEmp & "zact7\wsofys-7\*.*")
        RmDir(Glo_PathSinEmp & "zact7\wsofys-7")
        On Error GoTo 0
        Err.Clear()
    End Sub


End Class
