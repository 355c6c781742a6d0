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

''' <summary>
''' Answers the dialogs the program opens while it lives, as its user would, and keeps the texts of
''' its messages (Avisos): a message box gets the next answer given that is a DialogResult (else
''' what Decide says of its text, else Respuesta) through its own button, or OK where it has none;
''' an input box gets the next answer given that is a String (else "") and OK. The screens the
''' program opens modally are left to the test.
''' </summary>
Public Class Contestador
    Implements IDisposable
    Public ReadOnly Avisos As New List(Of String)
    Public Respuesta As DialogResult = DialogResult.Yes
    Public Decide As Func(Of String, DialogResult)
    Private ReadOnly Respuestas As New Queue(Of Object)
    Private WithEvents Reloj As New Timer With {.Interval = 50}

    Public Sub New(ByVal ParamArray Respuestas() As Object)
        For Each R As Object In Respuestas
            Me.Respuestas.Enqueue(R)
        Next
        Reloj.Start()
    End Sub

    Private Function Siguiente(Of T)(ByVal Si_No As T) As T
        Return If(Respuestas.Count > 0 AndAlso TypeOf Respuestas.Peek() Is T, CType(Respuestas.Dequeue(), T), Si_No)
    End Function

    Private Sub Reloj_Tick(sender As Object, e As EventArgs) Handles Reloj.Tick
        For Each Ventana As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not Ventana.Visible OrElse Not Ventana.Modal OrElse TypeOf Ventana Is FR_MANT Then Continue For
            Dim Texto As FieldInfo = Ventana.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim Caja As TextBox = Ventana.Controls.OfType(Of TextBox).FirstOrDefault()
            If Texto IsNot Nothing Then
                Dim Mensaje As String = CStr(Texto.GetValue(Ventana))
                Avisos.Add(Mensaje)
                Dim Res As DialogResult = Siguiente(If(Decide Is Nothing, Respuesta, Decide(Mensaje)))
                Dim Boton As Button = Ventana.Controls.OfType(Of Button).FirstOrDefault(Function(B) B.DialogResult = Res)
                If Boton Is Nothing Then Boton = Ventana.Controls.OfType(Of Button).FirstOrDefault(Function(B) B.DialogResult = DialogResult.OK)
                If Boton IsNot Nothing Then Boton.PerformClick() Else Ventana.DialogResult = Res
            ElseIf Caja IsNot Nothing Then
                Caja.Text = Siguiente("")
                Ventana.DialogResult = DialogResult.OK
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Reloj.Stop()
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

    ''' <summary>Catalog CONFIG with the screens of all the tests, made once a run.</summary>
    Public Sub Prepara_Config()
        If Config_Hecho Then Return
        Ejecuta("master", "RESTORE DATABASE CONFIG FROM DISK = '" & Fichero_Programa("CONFIG.SQL") & "' WITH REPLACE")
        Carga_Guion("CONFIG", Path.Combine(Path.GetDirectoryName(Fichero_Programa("CONFIG.SQL")), "..", "..", "tests", "Meltavia.Tests", "Datos", "CONFIG.ACCIONES.SQL"))
        Config_Hecho = True
    End Sub
End Module
