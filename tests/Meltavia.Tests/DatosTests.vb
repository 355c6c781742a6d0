Imports System.Drawing

''' <summary>
''' Module Datos against the SQL Server stand-in (127.0.0.1, port MELTAVIA_SQL_PORT, 1433 when
''' unset): catalog DATOS is a company restored from the template (VACIA12.bak) with a table TST of
''' the program's shape (every column ends with the table's code; key CODTST, as FIC would say).
''' </summary>
Public Class DatosTests
    Implements IDisposable

    Private ReadOnly Clv_Antes As DataSet = Clv
    Private ReadOnly Ds_Fic_Antes As DataSet = Ds_Fic

    Private Shared Function Lee(ByVal Sentencia As String) As Object
        Return Ejecuta("DATOS", Sentencia)
    End Function

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Ejecuta("master", "RESTORE DATABASE DATOS FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE")
        Ejecuta("DATOS", "CREATE TABLE TST (CODTST INT NOT NULL, NOMTST VARCHAR(30), IMPTST DECIMAL(10,2), FECTST DATETIME, ESTTST CHAR(1) DEFAULT 'N', IMATST IMAGE)")
        Ejecuta("DATOS", "INSERT INTO TST (CODTST, NOMTST, IMPTST) VALUES (1, 'UNO', 10.5)")
        SqlServer = True
        Glo_Catalogo = "DATOS"
        Glo_Usu = "ADMIN"
        SqlDatos = Conexion("DATOS")
        Haz_Susti_Tablas = False
        Permiso_Solo_Consultas = False
        Siempre_Abierta = False
        Avisa_Error = True
        Datos.Conecta(SqlDatos)
        Clv = New DataSet
        Clv.Tables.Add("TST").Columns.Add("CODTST")
        Ds_Fic = New DataSet
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clv = Clv_Antes
        Ds_Fic = Ds_Fic_Antes
    End Sub

    ''' <summary>
    ''' Sel reads rows (the Access-style double quotes of a query become T-SQL quotes) and Sql runs
    ''' a statement with the caller's connection argument left out; Sql_Sel_Dr_CnnStr gives the
    ''' first value, and Nothing for a NULL.
    ''' </summary>
    <Fact>
    Public Sub Sel_Sql_Y_Sql_Sel_Dr_Leen_Y_Escriben()
        Datos.Sql("UPDATE TST SET NOMTST = ""PRIMERO"" WHERE CODTST = 1")
        Dim Ds As DataSet = Datos.Sel("SELECT CODTST, NOMTST, IMPTST FROM TST WHERE NOMTST = ""PRIMERO""")
        Assert.Equal(1, Ds.Tables(0).Rows.Count)
        Assert.Equal(10.5, Valor(Ds.Tables(0).Rows(0)("IMPTST")))
        Assert.Equal("PRIMERO", Trim(Datos.Sql_Sel_Dr_CnnStr("SELECT NOMTST FROM TST WHERE CODTST = 1", Conexion("DATOS"))))
        Assert.Null(Datos.Sql_Sel_Dr_CnnStr("SELECT FECTST FROM TST WHERE CODTST = 1", Conexion("DATOS")))
    End Sub

    ''' <summary>
    ''' Graba: mode "A" inserts the row with the table's defaults for what it lacks, the default mode
    ''' updates the row of the key or inserts it when missing, mode "S" only updates, and only the
    ''' columns in Modificados when it names some. Borra deletes the row of the key.
    ''' </summary>
    <Fact>
    Public Sub Graba_En_Sus_Modos_Y_Borra()
        Dim Fila As DataRow = Datos.New_row("TST")
        Fila("CODTST") = 2
        Fila("NOMTST") = "DOS"
        Datos.Graba("TST", Fila, "A")
        Assert.Equal("DOS", Trim(CStr(Lee("SELECT NOMTST FROM TST WHERE CODTST = 2"))))
        Assert.Equal("N", Trim(CStr(Lee("SELECT ESTTST FROM TST WHERE CODTST = 2"))))

        Fila("NOMTST") = "DOS BIS"
        Fila("IMPTST") = 7
        Dim Grabado As Boolean
        Datos.Graba("TST", Fila, , , Grabado)
        Assert.True(Grabado)
        Assert.Equal("DOS BIS", Trim(CStr(Lee("SELECT NOMTST FROM TST WHERE CODTST = 2"))))

        Fila("CODTST") = 3
        Datos.Graba("TST", Fila)
        Assert.Equal(3, CInt(Lee("SELECT COUNT(*) FROM TST")))

        Fila("CODTST") = 4
        Datos.Graba("TST", Fila, "S")
        Assert.Equal(0, CInt(Lee("SELECT COUNT(*) FROM TST WHERE CODTST = 4")))

        Fila("CODTST") = 3
        Fila("NOMTST") = "TRES"
        Fila("IMPTST") = 99
        Datos.Graba("TST", Fila, "S", "", Grabado, "", "NOMTST")
        Assert.Equal("TRES", Trim(CStr(Lee("SELECT NOMTST FROM TST WHERE CODTST = 3"))))
        Assert.Equal(7, CDbl(Lee("SELECT IMPTST FROM TST WHERE CODTST = 3")))

        Dim Claves As New DataTable
        Claves.Columns.Add("CODTST")
        Dim Borrado As Boolean
        Datos.Borra("TST", Datos.Convierte_Row_Table(Fila), "", Claves, Borrado, "")
        Assert.True(Borrado)
        Assert.Equal(0, CInt(Lee("SELECT COUNT(*) FROM TST WHERE CODTST = 3")))
        Assert.Equal(2, CInt(Lee("SELECT COUNT(*) FROM TST")))
    End Sub

    ''' <summary>Guarda_Imagen stores a picture file in an image column and Carga_Imagen reads it back.</summary>
    <Fact>
    Public Sub Guarda_Y_Carga_Una_Imagen()
        Dim Fichero As String = IO.Path.GetTempFileName() & ".png"
        Using Dibujo As New Bitmap(8, 6)
            Dibujo.SetPixel(1, 1, Color.Red)
            Dibujo.Save(Fichero, Imaging.ImageFormat.Png)
        End Using
        Dim Werr As Boolean
        Datos.Guarda_Imagen(Werr, "TST", "CODTST", "IMATST", "CODTST = 1", Fichero)
        Assert.False(Werr)
        Dim Imagen As Image = Nothing
        Datos.Carga_Imagen(Werr, "TST", "CODTST", "IMATST", "CODTST = 1", Imagen)
        Assert.False(Werr)
        Assert.Equal(New Size(8, 6), Imagen.Size)
        IO.File.Delete(Fichero)
    End Sub

    ''' <summary>PA_Contador_Acu gives the next number of a counter through PA_CONTADOR_ACU and
    ''' keeps it in ACU; "R" gives the last one back.</summary>
    <Fact>
    Public Sub PA_Contador_Acu_Da_Numeros_Seguidos()
        Assert.Equal(1, Datos.PA_Contador_Acu("G", 50, "", "E", "", "", "", "", ""))
        Assert.Equal(2, Datos.PA_Contador_Acu("G", 50, "", "E", "", "", "", "", ""))
        Assert.Equal(2, CInt(Lee("SELECT NUMACU FROM ACU WHERE DRNACU = 50")))
        Assert.Equal(1, Datos.PA_Contador_Acu("R", 50, "2", "E", "", "", "", "", ""))
    End Sub

    ''' <summary>Two sessions insert customers one after the other: each runs the template's trigger
    ''' TR_CLI_INS, which reads FN_PALABRAS, and the words of both names reach PCL.</summary>
    <Fact>
    Public Sub Dos_Sesiones_Graban_Clientes_Seguidos()
        Dim Ok As Boolean
        Using Otra As New SqlClient.SqlConnection(Conexion("DATOS")), Cmd As New SqlClient.SqlCommand("INSERT INTO CLI (CODCLI, NOMCLI) VALUES (101, 'PRIMERO UNO')", Otra)
            Otra.Open()
            Cmd.ExecuteNonQuery()
            Datos.Sql("INSERT INTO CLI (CODCLI, NOMCLI) VALUES (102, 'SEGUNDO DOS')", "", Ok, False)
        End Using
        Assert.True(Ok)
        Assert.Equal(2, CInt(Lee("SELECT COUNT(*) FROM PCL WHERE CLIPCL = 102")))
    End Sub

    ''' <summary>Carga_Config_bak restores CONFIGCLI from the CONFIG.SQL beside the program, with no
    ''' dialog: the same screens, fields, buttons and keys as start.sh's batch-by-batch load of it.</summary>
    <Fact>
    Public Sub Carga_Config_bak_Da_Las_Pantallas_De_CONFIG_SQL()
        Dim WsofysPath_Antes As String = WsofysPath
        WsofysPath = IO.Path.GetDirectoryName(Fichero_Programa("CONFIG.SQL"))
        Using Panta As New FR_MANT, Dialogos As New Contestador
            Dim Id As Short = Forms.Nuevo("U-PRUEBA")
            Forms(Id).Panta = Panta
            Version7.Carga_Config_bak(Id)
            Forms(Id).Estado = "X"
            Assert.Empty(Dialogos.Avisos)
        End Using
        WsofysPath = WsofysPath_Antes
        Ejecuta("master", "RESTORE DATABASE CONFIGOSQL FROM DISK = '" & IO.Path.GetTempFileName() & "' WITH REPLACE")
        Carga_Guion("CONFIGOSQL", "CONFIG.SQL")
        For Each Tabla As String In {"FRM", "TXT", "LBL", "BOT", "LIS", "FIC"}
            Assert.Equal(CInt(Ejecuta("CONFIGOSQL", "SELECT COUNT(*) FROM " & Tabla)), CInt(Lee("SELECT COUNT(*) FROM CONFIGCLI.." & Tabla)))
        Next
    End Sub

End Class
