Imports System.Reflection

''' <summary>
''' The set-up the business test classes share: company NEGOCIO of the SQL Server stand-in
''' (127.0.0.1, port MELTAVIA_SQL_PORT, 1433 when unset) restored from the company template, then
''' opened as the login opens it as ADMIN (Carga_Cfg: the user, the administrator and the table keys
''' of the CONFIG catalog's FIC rows; the company's parameters), errors to the log; and what a user
''' writes before the first documents: an agent, a way of payment and a family of his own (7),
''' customers (their address 1 the one the company makes with them) and articles.
''' </summary>
Friend Module Negocio

    Public Function E(ByVal Sentencia As String, Optional ByVal Catalogo As String = "NEGOCIO") As Object
        Return Ejecuta(Catalogo, Sentencia)
    End Function

    Public Sub Abre_Empresa()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Prepara_Config()
        E("RESTORE DATABASE NEGOCIO FROM DISK = '" & Fichero_Programa("VACIA12.bak") & "' WITH REPLACE", "master")
        SqlServer = True
        Config_Sql = True
        Config_ConnSql = ""
        Glo_Catalogo = "NEGOCIO"
        Glo_Usu = "ADMIN"
        Glo_Pass = "ADMIN"
        ' The server's line of the company's SOFYSSQL.TXT, as the login reads it.
        Glo_Dns = Split(Split(Conexion(""), "=")(1), ";")(0)
        Glo_SqlUser = "sa"
        Glo_SqlPass = "sa"
        SqlDatos = Conexion("NEGOCIO")
        Datos.Conecta(SqlDatos)
        ' The login's loader keeps what it loaded per user: another company's table definitions go.
        GetType(FR_INICIO).Assembly.GetType("Meltavia.Comun_Publico").GetField("Cargado_Para", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, "")
        Dim Abierta As Boolean = True
        Carga_Cfg(True, Abierta)
        Get_Par(True)
        Glo_Hoy = Format(Today, "dd/MM/yyyy")
        Ejecutando_Tarea = True
        Avisa_Error = False
        E("INSERT INTO AGE (CODAGE, NOMAGE) VALUES (7, 'VENTAS')")
        E("INSERT INTO FPA (CODFPA, DESFPA, ESTFPA) VALUES (7, 'CONTADO', 'A')")
        E("INSERT INTO FAM (CODFAM, NOMFAM) VALUES (7, 'GENERAL')")
    End Sub

    Public Sub Alta_Cliente(ByVal Codigo As Integer)
        E("INSERT INTO CLI (CODCLI, NOMCLI, AGECLI, FPACLI, IVACLI, REQCLI, DIXCLI) VALUES (" & Codigo & ", 'CLIENTE " & Codigo & "', 7, 7, 'S', 'N', 1)")
    End Sub

    ''' <summary>An article of family 7 and its stock row in warehouse 1; Campos/Valores: more columns.</summary>
    Public Sub Alta_Articulo(ByVal Codigo As String, ByVal Nombre As String, Optional ByVal Campos As String = "", Optional ByVal Valores As String = "")
        E("INSERT INTO ART (CODART, DESART, FAMART, IVAART" & Campos & ") VALUES ('" & Codigo & "', '" & Nombre & "', 7, '1'" & Valores & ")")
        E("INSERT INTO ARA (ARTARA, ALMARA, LOTARA) VALUES ('" & Codigo & "', 1, '')")
    End Sub

End Module

''' <summary>
''' The business routines (finishing a document, a delivery note's type change, production orders,
''' a spreadsheet into a table) through the program's own code on a company restored from the
''' template, and the rules they rest on: prices, counters and document totals.
''' </summary>
Public Class NegocioTests

    Public Sub New()
        Abre_Empresa()
    End Sub

    ''' <summary>A delivery note of customer 1 with two lines, 2 x 50 of A1 and 1 x 20 of A2.</summary>
    Private Shared Sub Albaran(ByVal Tip As String, ByVal Num As Integer, ByVal Iva As String)
        E("INSERT INTO CAC (DOCCAC, TIPCAC, NUMCAC, CLICAC, AGECAC, FPACAC, FECCAC, ESTCAC, IVACAC, REQCAC, DCOCAC, DPPCAC) VALUES ('ALB', '" & Tip & "', " & Num & ", 1, 7, 7, '03/02/2025', 'P', '" & Iva & "', 'N', 10, 0)")
        E("INSERT INTO DAC (DOCDAC, TIPDAC, CDCDAC, LINDAC, CODDAC, ALMDAC, CANDAC, PREDAC, TOTDAC) VALUES ('ALB', '" & Tip & "', " & Num & ", 10, 'A1', 1, 2, 50, 100)")
        E("INSERT INTO DAC (DOCDAC, TIPDAC, CDCDAC, LINDAC, CODDAC, ALMDAC, CANDAC, PREDAC, TOTDAC) VALUES ('ALB', '" & Tip & "', " & Num & ", 20, 'A2', 1, 1, 20, 20)")
    End Sub

    Private Shared Sub Albaranes(ByVal Tip As String, ByVal Num As Integer, ByVal Iva As String)
        Alta_Cliente(1)
        Alta_Articulo("A1", "UNO")
        Alta_Articulo("A2", "DOS")
        Albaran(Tip, Num, Iva)
    End Sub

    ''' <summary>Finishing a new delivery note works out its totals from its lines (10 %
    ''' commercial discount, VAT 21 of the company's parameters) and frees the user's edit lock;
    ''' a note that was not made gets the code's notice and no header.</summary>
    <Fact>
    Public Sub Fin_Creacion_Doc_Calcula_Totales_Y_Desbloquea()
        Albaranes("0", 7, "S")
        E("INSERT INTO BLQ (FICBLQ, DOCBLQ, TIPBLQ, NUMBLQ, USUBLQ) VALUES ('CAC', 'ALB', '0', 7, 'ADMIN')")
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Dim Cabecera As DataRow = Panta.Fin_Creacion_Doc("E", "ALB", "0", "7", 0, Nothing, 0, 0, False, "")
            Assert.Equal(120D, CDec(Cabecera("BRUCAC")))
            Assert.Null(Panta.Fin_Creacion_Doc("E", "ALB", "0", "8", 0, Nothing, 0, 0, False, ""))
            Assert.Contains("AVISO: No se creó el documento ALB-0-8", Dialogos.Avisos)
        End Using
        Assert.Equal(108D, CDec(E("SELECT BAICAC FROM CAC WHERE NUMCAC = 7")))
        Assert.Equal(130.68D, CDec(E("SELECT TOTCAC FROM CAC WHERE NUMCAC = 7")))
        Assert.Equal(0, CInt(E("SELECT COUNT(*) FROM BLQ")))
    End Sub

    ''' <summary>A pending type-1 delivery note becomes type 0 with the next number of
    ''' counter 2, takes its lines and totals, and the old one is closed pointing at it.</summary>
    <Fact>
    Public Sub Cambia_Tipo_Albaran_De_1_A_0()
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (2, 40, 'ALBARANES')")
        Albaranes("1", 5, "S")
        Using Panta As New FR_MANT
            Llama(Panta, "Cambia_Tipo_Albaran_Cliente_10", "", "ALB", "1", "5")
        End Using
        Assert.Equal(2, CInt(E("SELECT COUNT(*) FROM DAC WHERE TIPDAC = '0' AND CDCDAC = 41")))
        Assert.Equal(130.68D, CDec(E("SELECT TOTCAC FROM CAC WHERE TIPCAC = '0' AND NUMCAC = 41")))
        Assert.Equal("X", Trim(CStr(E("SELECT ESTCAC FROM CAC WHERE TIPCAC = '1' AND NUMCAC = 5"))))
        Assert.Equal("41", Trim(CStr(E("SELECT NRECAC FROM CAC WHERE TIPCAC = '1' AND NUMCAC = 5"))))
    End Sub

    ''' <summary>Each production need accepted by the user becomes an order of its own numbered
    ''' by counter 96, whose product line gets the materials of its bill (DES) and their cost.</summary>
    <Fact>
    Public Sub Orden_De_Fabricacion_Segun_Necesidades()
        E("UPDATE PAR SET VALPAR = 'FAB' WHERE CODPAR = 'FABTIPORD'")
        Get_Par(False)
        Alta_Articulo("M1", "MATERIAL", ", UPCART", ", 1.5")
        Alta_Articulo("P1", "PRODUCTO")
        E("INSERT INTO DES (ARTDES, CLIDES, TIPDES, LINDES, MATDES, CANDES, PESDES) VALUES ('P1', 0, '0', 1, 'M1', 2, 0)")
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (96, 9, 'FABRICACION')")
        E("INSERT INTO NECFAB (CODNECFAB, USUNECFAB, ARTNECFAB, DESNECFAB, ALMNECFAB, NECCNECFAB, FABCNECFAB, NECPNECFAB, FABPNECFAB) VALUES (1, 'ADMIN', 'P1', 'PRODUCTO', 1, 3, 3, 0, 0)")
        E("INSERT INTO NECFAB (CODNECFAB, USUNECFAB, ARTNECFAB, DESNECFAB, ALMNECFAB, NECCNECFAB, FABCNECFAB, NECPNECFAB, FABPNECFAB) VALUES (2, 'ADMIN', 'P1', 'PRODUCTO', 1, 2, 2, 0, 0)")
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Panta.Genera_Ordenes_Segun_NecFab()
        End Using
        Assert.Equal("P", Trim(CStr(E("SELECT ESTCFA FROM CFA WHERE DOCCFA = 'FAB' AND NUMCFA = 10"))))
        Assert.Equal(6D, CDec(E("SELECT CANDF2 FROM DF2 WHERE CFADF2 = 10 AND DF1DF2 = 'P1' AND CODDF2 = 'M1'")))
        Assert.Equal(3D, CDec(E("SELECT PVPDF1 FROM DF1 WHERE CFADF1 = 10 AND CODDF1 = 'P1'")))
        Assert.Equal(4D, CDec(E("SELECT CANDF2 FROM DF2 WHERE CFADF2 = 11 AND DF1DF2 = 'P1' AND CODDF2 = 'M1'")))
        Assert.Equal(0, CInt(E("SELECT COUNT(*) FROM NECFAB")))
    End Sub

    ''' <summary>A spreadsheet whose first row names the columns loads its rows into the
    ''' table it is for, numbers as numbers.</summary>
    <Fact>
    Public Sub Hoja_De_Calculo_A_Tabla()
        Dim Fichero As String = IO.Path.Combine(IO.Path.GetTempPath(), "NEGOCIO_ART.xlsx")
        Using Libro As New ClosedXML.Excel.XLWorkbook
            Dim Hoja = Libro.AddWorksheet("Hoja1")
            Hoja.Cell(1, 1).Value = "CODART" : Hoja.Cell(1, 2).Value = "DESART" : Hoja.Cell(1, 3).Value = "PV1ART" : Hoja.Cell(1, 4).Value = "FAMART"
            Hoja.Cell(2, 1).Value = "X1" : Hoja.Cell(2, 2).Value = "PRIMERO" : Hoja.Cell(2, 3).Value = 2.5 : Hoja.Cell(2, 4).Value = 7
            Hoja.Cell(3, 1).Value = "X2" : Hoja.Cell(3, 2).Value = "SEGUNDO" : Hoja.Cell(3, 3).Value = 4 : Hoja.Cell(3, 4).Value = 7
            Libro.SaveAs(Fichero)
        End Using
        Using Panta As New FR_MANT
            Panta.Recoge_Fichero_Xls(Fichero, "ART", "", "NOAVISA")
        End Using
        Assert.Equal(2.5D, CDec(E("SELECT PV1ART FROM ART WHERE CODART = 'X1'")))
        Assert.Equal("SEGUNDO", Trim(CStr(E("SELECT DESART FROM ART WHERE CODART = 'X2'"))))
    End Sub

    ''' <summary>Sales prices: an agreement for the customer and article range wins over the
    ''' customer's own price, which wins over the price of the customer's tariff.</summary>
    <Fact>
    Public Sub Precio_Convenio_Antes_Que_Precio_Cliente_Antes_Que_Tarifa()
        Alta_Cliente(1)
        Alta_Articulo("A1", "UNO")
        Dim Precio, D1, D2, D3, D4 As Double, Especial As Boolean, Origen As String = ""
        Dim Calcula = Sub() Version7.Precios("E", "A1", 1, 1, "03/02/2025", "", "CAC", 0, 0, 1, 10, 8, 0, 0, 0, 0, "1", 0, 5, 2, 0,
                                             Precio, D1, D2, D3, D4, Especial, "", "", "", 0, 0, False, 0, Origen, 1)
        Calcula()
        Assert.Equal({8.0, 5.0}, {Precio, D1})
        E("INSERT INTO CLN (CLICLN, ARTCLN, NETCLN) VALUES (1, 'A1', 6.5)")
        Calcula()
        Assert.Equal({6.5, 0.0}, {Precio, D1})
        E("INSERT INTO CLA (CODCLA, CLICLA, CLFCLA, ARICLA, ARFCLA, FEICLA, FEFCLA, CAICLA, CAFCLA, NETCLA, DT1CLA) VALUES (1, 1, 1, 'A', 'B', '01/01/2025', '31/12/2025', 0, 0, 4.25, 0)")
        Calcula()
        Assert.Equal("NETCLA", Origen)
        Assert.Equal(4.25, Precio)
    End Sub

    ''' <summary>A number given back returns to its counter only when it is the last one given.</summary>
    <Fact>
    Public Sub Contador_Devuelve_Solo_El_Ultimo_Numero()
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (2, 41, 'ALBARANES')")
        Dim Sin_Numero As Boolean
        Assert.Equal(42L, Contador_Acu(Sin_Numero, "", "G", 2))
        Assert.Equal(43L, Contador_Acu(Sin_Numero))
        Contador_Acu(Sin_Numero, "", "R", 2, "42")
        Assert.Equal(43L, Contador_Acu(Sin_Numero, "", "L", 2))
        Contador_Acu(Sin_Numero, "", "R", 2, "43")
        Assert.Equal(43L, Contador_Acu(Sin_Numero, "", "G", 2))
        Assert.False(Sin_Numero)
    End Sub

    ''' <summary>With prices that carry the VAT (IVA "I") the total is the discounted gross and the
    ''' base is taken out of it; a document that does not exist gives no header.</summary>
    <Fact>
    Public Sub Totales_Con_Iva_Incluido_Y_Documento_Que_No_Existe()
        Albaranes("0", 8, "I")
        Dim Cabecera As DataRow = Version7.Actualiza_Totales_Doc("E", "ALB", "0", 8)
        Assert.Equal(108D, CDec(Cabecera("TOTCAC")))
        Assert.Equal(89.26D, CDec(Cabecera("BAICAC")))
        Assert.Null(Version7.Actualiza_Totales_Doc("E", "ALB", "0", 99))
    End Sub

End Class
