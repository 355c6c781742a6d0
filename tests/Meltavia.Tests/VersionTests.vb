Imports System.Data.SqlClient

''' <summary>
''' The company template and the upgrade at login (J5, J10): a catalog restored from the template
''' reaches the last version through Check_Version, one step after another; a version left marked X
''' by an interrupted step is offered again; a login that finds the database up to date runs no
''' step; Arregla_Sql adapts the steps' DDL to the engine in use. The SQL Server stand-in listens on
''' 127.0.0.1, port MELTAVIA_SQL_PORT (1433 when unset).
''' </summary>
Public Class VersionTests

    ' The steps the first commit lacks: the chain passes from n to n + 1 without them.
    Private Shared ReadOnly Sin_Paso As Integer() = {408, 409, 410, 411, 412, 413, 414, 440, 642, 643, 644, 645, 646, 647, 648, 649, 650, 651, 652, 653, 1149}

    Private Shared Function Conexion(ByVal Catalogo As String) As String
        Dim Puerto As String = Environment.GetEnvironmentVariable("MELTAVIA_SQL_PORT")
        If String.IsNullOrEmpty(Puerto) Then Puerto = "1433"
        Return "Data Source=127.0.0.1," & Puerto & ";Initial Catalog=" & Catalogo & ";User ID=sa;Password=sa;Workstation ID=ADMIN"
    End Function

    Private Shared Function Plantilla() As String
        Dim Carpeta As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(Carpeta.FullName, "src", "WSOFYS-7", "VACIA12.bak"))
            Carpeta = Carpeta.Parent
        End While
        Return IO.Path.Combine(Carpeta.FullName, "src", "WSOFYS-7", "VACIA12.bak")
    End Function

    Private Shared Function Ejecuta(ByVal Catalogo As String, ByVal Sentencia As String) As Object
        Using Cn As New SqlConnection(Conexion(Catalogo)), Cmd As New SqlCommand(Sentencia, Cn)
            Cn.Open()
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A new company from the template, opened by the program as the login opens one.</summary>
    Private Shared Sub Empresa_Nueva(ByVal Catalogo As String)
        Ejecuta("master", "RESTORE DATABASE " & Catalogo & " FROM DISK = '" & Plantilla() & "' WITH REPLACE")
        SqlServer = True
        Glo_Catalogo = Catalogo
        SqlDatos = Conexion(Catalogo)
        Iniciando7 = False
        Datos.Conecta(SqlDatos)
    End Sub

    ''' <summary>Answers the program's dialogs while it runs: Yes to repeating an interrupted step, No to the rest, which it keeps.</summary>
    Private Class Contestador
        Implements IDisposable
        Public ReadOnly Avisos As New List(Of String)
        Private WithEvents Reloj As New Timer With {.Interval = 100}
        Public Sub New()
            Reloj.Start()
        End Sub
        Private Sub Reloj_Tick(sender As Object, e As EventArgs) Handles Reloj.Tick
            For Each Ventana As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If Ventana.Modal Then
                    Dim Campo = Ventana.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    Dim Texto As String = If(Campo Is Nothing, Ventana.Text, CStr(Campo.GetValue(Ventana)))
                    If Texto.Contains("versión anterior") Then
                        Ventana.DialogResult = DialogResult.Yes
                    Else
                        Avisos.Add(Texto)
                        Ventana.DialogResult = DialogResult.No
                    End If
                End If
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Reloj.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' J10: a company restored from the template whose first upgrade step was interrupted (VERSION
    ''' X7.000) is offered the step again; accepted, every step runs once, in order, passing over
    ''' the steps the program lacks, with its progress in the Abriendo label, and VERSION ends at
    ''' 7.1181. The next login finds nothing to do.
    ''' </summary>
    <Fact>
    Public Sub La_Plantilla_Llega_A_La_Ultima_Version_Paso_A_Paso()
        Empresa_Nueva("VERSIONJ10")
        Ejecuta("VERSIONJ10", "UPDATE VERSION SET VER = 'X7.000'")
        Dim Inicio As New FR_INICIO
        Dim Abriendo As Label = CType(GetType(FR_INICIO).GetProperty("Abriendo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Inicio), Label)
        Dim Nuevas As New List(Of Integer)
        AddHandler Abriendo.TextChanged, Sub()
                                             If Abriendo.Text Like "Nueva versión 7.* actualizada" Then Nuevas.Add(CInt(Val(Mid(Abriendo.Text, 17))))
                                         End Sub
        Using Dialogos As New Contestador
            Inicio.Check_Version()
            Assert.Equal("7.1181", Trim(CStr(Ejecuta("VERSIONJ10", "SELECT VER FROM VERSION"))))
            Dim Esperadas = Enumerable.Range(0, 1181).Where(Function(n) Not Sin_Paso.Contains(n)).Select(Function(n) n + 1).ToList()
            Assert.Equal(Esperadas, Nuevas)
            Assert.Empty(Dialogos.Avisos)

            Nuevas.Clear()
            Inicio.Check_Version()
            Assert.Empty(Nuevas)
            Assert.Equal("7.1181", Trim(CStr(Ejecuta("VERSIONJ10", "SELECT VER FROM VERSION"))))
        End Using
        Inicio.Dispose()
    End Sub

    ''' <summary>
    ''' Arregla_Sql: on SQL Server the Access types of the steps become T-SQL ones (a DECIMAL without
    ''' precision keeps decimals), precise types, names and literals stay; on Access the T-SQL only
    ''' types and clauses go back to Jet.
    ''' </summary>
    <Fact>
    Public Sub Arregla_Sql_Adapta_El_DDL_Al_Motor()
        Dim Antes As Boolean = SqlServer
        Try
            SqlServer = True
            Assert.Equal("ALTER TABLE DMO ADD TOTDMO DECIMAL(19,6) NOT NULL DEFAULT 0", Arregla_Sql("ALTER TABLE DMO ADD TOTDMO DECIMAL NOT NULL DEFAULT 0"))
            Assert.Equal("CREATE TABLE X ( A TEXT, B DATETIME, C IMAGE, D DECIMAL(16,9), E [decimal](18, 0), F SMALLDATETIME )", Arregla_Sql("CREATE TABLE X ( A MEMO, B DATE, C OLEOBJECT, D DECIMAL(16,9), E [decimal](18, 0), F SMALLDATETIME )"))
            Assert.Equal("UPDATE PAR SET NOMPAR = 'DATE MEMO DECIMAL' WHERE CODPAR = 'X'", Arregla_Sql("UPDATE PAR SET NOMPAR = 'DATE MEMO DECIMAL' WHERE CODPAR = 'X'"))
            SqlServer = False
            Assert.Equal("ALTER TABLE [PAI] ADD CONSTRAINT [I_PAI] PRIMARY KEY ([CODPAI])", Arregla_Sql("ALTER TABLE [PAI] WITH NOCHECK ADD CONSTRAINT [I_PAI] PRIMARY KEY CLUSTERED ([CODPAI]) ON [PRIMARY]"))
            Assert.Equal("ALTER TABLE CAS ADD OBSCAS MEMO, FECCAS DATETIME, IMPCAS DOUBLE", Arregla_Sql("ALTER TABLE CAS ADD OBSCAS TEXT, FECCAS SMALLDATETIME, IMPCAS DECIMAL"))
        Finally
            SqlServer = Antes
        End Try
    End Sub

End Class
