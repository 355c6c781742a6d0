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

''' <summary>Answers every dialog the program opens while it runs, and keeps its text.</summary>
Public Class Contestador
    Implements IDisposable
    Public ReadOnly Avisos As New List(Of String)
    Private ReadOnly Respuesta As DialogResult
    Private WithEvents Reloj As New Timer With {.Interval = 100}
    Public Sub New(Optional ByVal Respuesta As DialogResult = DialogResult.Yes)
        Me.Respuesta = Respuesta
        Reloj.Start()
    End Sub
    Private Sub Reloj_Tick(sender As Object, e As EventArgs) Handles Reloj.Tick
        For Each Ventana As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Ventana.Modal Then
                Dim Texto = Ventana.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                Avisos.Add(If(Texto Is Nothing, Ventana.Text, CStr(Texto.GetValue(Ventana))))
                Ventana.DialogResult = Respuesta
            End If
        Next
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Reloj.Dispose()
    End Sub
End Class

''' <summary>
''' The SQL Server stand-in the tests share (127.0.0.1, port MELTAVIA_SQL_PORT, 1433 when unset),
''' and its catalog CONFIG as start.sh makes it.
''' </summary>
Public Module Servidor
    Private Config_Hecho As Boolean

    Public Function Conexion(ByVal Catalogo As String) As String
        Dim Puerto As String = Environment.GetEnvironmentVariable("MELTAVIA_SQL_PORT")
        If String.IsNullOrEmpty(Puerto) Then Puerto = "1433"
        Return "Data Source=127.0.0.1," & Puerto & ";Initial Catalog=" & Catalogo & ";User ID=sa;Password=sa;Workstation ID=ADMIN"
    End Function

    ''' <summary>Runs a batch in a catalog; the first value it reads, if any.</summary>
    Public Function Ejecuta(ByVal Catalogo As String, ByVal Sentencia As String) As Object
        Using Cn As New SqlClient.SqlConnection(Conexion(Catalogo)), Cmd As New SqlClient.SqlCommand(Sentencia, Cn)
            Cn.Open()
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A file the program ships in src/WSOFYS-7.</summary>
    Public Function Fichero_Programa(ByVal Nombre As String) As String
        Dim Raiz As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(Raiz.FullName, "src", "WSOFYS-7", Nombre))
            Raiz = Raiz.Parent
        End While
        Return Path.Combine(Raiz.FullName, "src", "WSOFYS-7", Nombre)
    End Function

    ''' <summary>Runs a script (a path, or a file of src/WSOFYS-7) into a catalog, batch by batch (GO).</summary>
    Public Sub Carga_Guion(ByVal Catalogo As String, ByVal Fichero As String)
        Dim Lote As New Text.StringBuilder
        For Each Linea As String In File.ReadAllLines(If(File.Exists(Fichero), Fichero, Fichero_Programa(Fichero))).Concat({"GO"})
            If Trim(Linea).ToUpper = "GO" Then
                If Trim(Lote.ToString) <> "" Then Ejecuta(Catalogo, Lote.ToString)
                Lote.Clear()
            Else
                Lote.AppendLine(Linea)
            End If
        Next
    End Sub

    ''' <summary>Lets the window manager activate a screen (its Activated takes what it was handed), within five seconds.</summary>
    Public Sub Espera_Activa(ByVal Ventana As Form)
        Dim Hasta As Date = Now.AddSeconds(5)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until Form.ActiveForm Is Ventana OrElse Now > Hasta
        Application.DoEvents()
    End Sub

    ''' <summary>Runs a routine of a screen, private ones too.</summary>
    Public Sub Llama(ByVal Panta As FR_MANT, ByVal Rutina As String, ByVal ParamArray Argumentos() As Object)
        GetType(FR_MANT).GetMethod(Rutina, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Panta, Argumentos)
    End Sub

    ''' <summary>Catalog CONFIG with the screens of all the jobs, made once a run.</summary>
    Public Sub Prepara_Config()
        If Config_Hecho Then Return
        Ejecuta("master", "RESTORE DATABASE CONFIG FROM DISK = '" & Fichero_Programa("CONFIG.SQL") & "' WITH REPLACE")
        Carga_Guion("CONFIG", Path.Combine(Path.GetDirectoryName(Fichero_Programa("CONFIG.SQL")), "..", "..", "tests", "Meltavia.Tests", "Datos", "CONFIG.ACCIONES.SQL"))
        Config_Hecho = True
    End Sub
End Module
