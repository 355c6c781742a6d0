' Handles start-form actions for creating and finding a company. The new-company button builds a
' list of pipe-separated SQL Server connection strings of the form
' type|server|catalog|user|password. It takes them from development entries, from connection text
' files found under AppDrive, then from fixed local defaults. It offers each one in turn, tests it
' with a query on master..sysdatabases, and passes the first accepted string to
' Nueva_Empresa_SqlServer. The other handlers fill default login values, end the process on close,
' and classify path-like strings in Es_Empresa.
Imports System.Data.OleDb
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gives up at once when the creation script is missing. Slot 0 of both lists is left empty and
    ''' every loop starts at 1. The first candidate the user accepts and confirms creates the
    ''' company and leaves the method. If none is accepted, a manually typed string is tried as a
    ''' last chance.
    ''' </summary>
    Private Sub Nueva_Click(sender As System.Object, e As System.EventArgs) Handles Nueva.Click


        Dim Lista_Empresas(0) As String

        Dim Empresa As String
        Dim i As Short
        Dim Mi_Equipo As String

        Dim FIC As String

        FIC = WsofysPath & "\CREATE7.SQL"
        If Not Existe_fic(FIC, False) Then
            Exit Sub
        End If

        Cursor.Current = Cursors.WaitCursor

        Mi_Equipo = Environment.MachineName

        Dim Esta As Boolean

        Esta = False


        ' These shared flags are forced to SQL Server Express mode before any connection is built,
        ' so Genera_Cnn sees them set.
        SQLServer = True
        SQLExpress = True

        If Glo_Desarrollo Then
            ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
            Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|devpc.example\SQL2019,1488||sa|<PASSWORD_1>"

            ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
            Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|devpc.example\SQL2019,1488||sa|<PASSWORD_1>"

            ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
            Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|devpc.example\SQL2019,1488||sa|<PASSWORD_2>"
        End If


        Dim LISTA_FICHEROS() As String = {""}
        ReDim LISTA_FICHEROS(0)

        Dim Ini_Campos() As String

        Dim Fichero_util As String

        Dim Candidata As String

        ' Outside development mode the file scan always runs. With either development flag set, it
        ' runs only if the user agrees.
        If (Not Glo_Desarrollo And Not Glo_DesarrolloBraletro) OrElse (MsgBoxResult.Yes = MsgBox("¿Deseas buscar posibles conexiones ahora en todos los SOFYSSQL.TXT (puede tardar...)?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical)) Then
            ' The folder is created first so that the recursive listing always has a root to walk.
            If Not Existe_dir(AppDrive & "\SOFYSDAT", False) Then
                MkDir(AppDrive & "\SOFYSDAT")
            End If
            Lista_Ficheros_Recursiva(AppDrive & "\SOFYSDAT", "SOFYSSQL.TXT", LISTA_FICHEROS, -1, "", False)

            Candidata = ""
            Dim x As Short

            For x = 1 To UBound(LISTA_FICHEROS)

                Ini_Campos = Get_Campos(File.ReadAllText(LISTA_FICHEROS(x)))

                ' Only files that split into exactly five fields (indexes 1 to 5) are used. The
                ' catalog field 3 is dropped from the rebuilt string.
                If UBound(Ini_Campos) = 5 Then
                    ' A password field containing "##" is first passed through
                    ' Des_Catalogo_Usuario_Password together with field 3.
                    If InStr(Ini_Campos(5), "##") > 0 Then
                        Fichero_util = Ini_Campos(1) & "|" & Ini_Campos(2) & "||" & Ini_Campos(4) & "|" & Des_Catalogo_Usuario_Password(Ini_Campos(3), Ini_Campos(5))
                    Else
                        Fichero_util = Ini_Campos(1) & "|" & Ini_Campos(2) & "||" & Ini_Campos(4) & "|" & Ini_Campos(5)
                    End If

                    ' Wrapping both sides in tabs matches whole entries only. With Candidata
                    ' "S|a||u|p" plus a tab, the same string is found and skipped. "S|a||u|px" is
                    ' not found, so it is added.
                    If InStr(vbTab & Candidata, vbTab & Fichero_util & vbTab) = 0 Then
                        Candidata = Candidata & Fichero_util & vbTab
                    End If
                End If
            Next

            Ini_Campos = Get_Campos_Tab(Candidata)


            ' Only pieces containing SQLSERVER are added, after any development entries.
            For x = 1 To UBound(Ini_Campos)

                If InStr(Ini_Campos(x), "SQLSERVER") > 0 Then

                    ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
                    Lista_Empresas(UBound(Lista_Empresas)) = Ini_Campos(x)

                End If
            Next
        End If

        ' The fixed defaults always go last, so discovered servers are offered first. They cover
        ' the local and machine-name instances and case variants of the sa credentials.
        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|(local)\sqlexpress||sa|braletro"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|" & Mi_Equipo & "\sqlexpress||sa|braletro"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|(local)\sqlexpress||sa|BRALETRO"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|" & Mi_Equipo & "\sqlexpress||sa|BRALETRO"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|(local)||sa|braletro"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|(local)||sa|BRALETRO"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|(local)\sqlexpress\sqlexpress||sa|BRALETRO"

        ReDim Preserve Lista_Empresas(UBound(Lista_Empresas) + 1)
        Lista_Empresas(UBound(Lista_Empresas)) = "SQLSERVER|" & Mi_Equipo & "\sqlexpress\sqlexpress||sa|BRALETRO"

        ' Avisa_Error stays cleared while candidate servers are probed.
        Avisa_Error = False

        For i = 1 To UBound(Lista_Empresas)

            Empresa = Lista_Empresas(i)

            ' Field 2 is the server, e.g. "(local)\sqlexpress" for
            ' "SQLSERVER|(local)\sqlexpress||sa|braletro".
            If MsgBoxResult.Yes = (MsgBox("¿Desea conectar con el servidor " & Get_Campos(Empresa)(2) & "?", MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question)) Then

                Dim Tb As DataSet = Nothing
                Dim Hay_Error As Boolean = False
                Dim Mensaje_Error As Object = ""
                Tb = Sel("SELECT * FROM MASTER..SYSDATABASES", "", Genera_Cnn(Empresa, ""), False, Hay_Error, Mensaje_Error, "", False)

                ' A returned table means the connection and query succeeded. Otherwise the server
                ' is reported and the loop moves on to the next candidate.
                If Tb.Tables.Count > 0 Then
                    If MsgBoxResult.Yes = (MsgBox("¿Desea crear la empresa en el servidor " & Get_Campos(Empresa)(2) & "?", MsgBoxStyle.YesNo + MsgBoxStyle.Question)) Then

                        Esta = True
                        Nueva_Empresa_SqlServer(Empresa)

                        Exit Sub
                    End If
                Else
                    MsgBox("ERROR al conectar con servidor " & Get_Campos(Empresa)(2), MsgBoxStyle.Critical)
                End If
            End If

        Next


        If Not Esta Then
            ' The default text shows the expected five-field layout for the user to edit.
            Empresa = InputBox("NUEVA EMPRESA", "Indique datos de conexión", "SQLSERVER|(local)\sqlexpress||sa|braletro")

            Dim Tb As DataSet = Nothing
            Dim Hay_Error As Boolean = False
            Dim Mensaje_Error As Object = ""
            Tb = Sel("SELECT * FROM MASTER..SYSDATABASES", "", Genera_Cnn(Empresa, ""), False, Hay_Error, Mensaje_Error, "", False)

            If Tb.Tables.Count > 0 Then
                If MsgBoxResult.Yes = (MsgBox("¿Desea intentar la conexión con?" & vbCrLf & vbCrLf & Empresa, MsgBoxStyle.YesNo)) Then

                    Esta = True
                    Nueva_Empresa_SqlServer(Empresa)

                    Exit Sub
                End If
            Else

                MsgBox("Datos de conexión erróneos. Revise el nombre del servidor, password, etc.", MsgBoxStyle.OkOnly)

            End If

        End If

        ' Restores Avisa_Error. The paths that create a company return before reaching this point.
        Avisa_Error = True
    End Sub

    ''' <summary>
    ''' When Nada is true for the user or password box, that box is set to ADMIN before Buscar runs.
    ''' </summary>
    Private Sub Buscar_Empresa_Click(sender As System.Object, e As System.EventArgs) Handles Buscar_Empresa.Click

        If Nada(USUARIO.Text, False) Then
            USUARIO.Text = "ADMIN"
        End If

        If Nada(PASSWORD.Text, False) Then
            PASSWORD.Text = "ADMIN"
        End If
        Buscar()
    End Sub

    Private Sub FR_INICIO_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' End stops the whole process, not just this form, when the connection was flagged as
        ' wrong.
        If Conexión_erronea Then
            End
        End If

    End Sub

    ''' <summary>
    ''' And binds tighter than Or here. Examples that return True: "\\srv\SOFYSDAT", "C:\data|x"
    ''' and a folder on the program's drive AppDrive, such as "DEMO|/MELTAVIA\SOFYSDAT\DEMO".
    ''' </summary>
    Private Function Es_Empresa(Tira As String) As Boolean
        ' The UCase comparison makes "sofysdat" match too. In the next test, the SOFYSDAT and
        ' AppDrive checks ignore case, but the "\\", ":\" and "|" checks are literal.
        If UCase(Tira) = "SOFYSDAT" Then
            Es_Empresa = True
        ElseIf InStr(Tira, "\\") > 0 And InStr(UCase(Tira), "SOFYSDAT") > 0 Or InStr(Tira, ":\") > 0 And InStr(Tira, "|") > 0 Or InStr(UCase(Tira), "|" & UCase(AppDrive) & "\") > 0 Then
            Es_Empresa = True
        Else
            Es_Empresa = False
        End If
    End Function
End Class
