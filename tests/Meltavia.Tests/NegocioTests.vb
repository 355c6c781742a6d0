''' <summary>
''' The business routines (J40, J41, J43) through the program's own code, and the rules they rest
''' on: prices, counters and document totals. Catalog NEGOCIO of the SQL Server stand-in
''' (127.0.0.1, port MELTAVIA_SQL_PORT, 1433 when unset) holds the tables the routines read.
''' </summary>
Public Class NegocioTests

    Private Shared Function E(ByVal Sentencia As String, Optional ByVal Catalogo As String = "NEGOCIO") As Object
        Return Ejecuta(Catalogo, Sentencia)
    End Function

    Private Shared ReadOnly Tablas As String() = {
        "PAR (USUPAR VARCHAR(10), CODPAR VARCHAR(10), VALPAR VARCHAR(100))",
        "ACU (DRNACU SMALLINT, NUMACU INT, DESACU VARCHAR(40))",
        "BLQ (FICBLQ CHAR(5), DOCBLQ CHAR(3), TIPBLQ CHAR(1), NUMBLQ INT, USUBLQ CHAR(10), SERBLQ CHAR(3))",
        "ART (CODART VARCHAR(15) PRIMARY KEY, DESART VARCHAR(65), PV1ART DECIMAL(19,6), PV2ART DECIMAL(19,6), DT1ART DECIMAL(19,6), IVAART CHAR(1), FAMART INT, PROART INT, UPCART DECIMAL(19,6), INVART CHAR(1))",
        "CLI (CODCLI INT PRIMARY KEY, NOMCLI VARCHAR(40), IVACLI CHAR(1), REQCLI CHAR(1), TARCLI INT, TTACLI INT)",
        "CLN (CLICLN INT, ARTCLN VARCHAR(15), NETCLN DECIMAL(19,6), PRECLN DECIMAL(19,6), DT1CLN DECIMAL(19,6))",
        "CLA (CLICLA INT, CLFCLA INT, ARICLA VARCHAR(15), ARFCLA VARCHAR(15), FEICLA DATETIME, FEFCLA DATETIME, CAICLA DECIMAL(19,6), CAFCLA DECIMAL(19,6), NETCLA DECIMAL(19,6), DT1CLA DECIMAL(19,6))",
        "CAC (DOCCAC CHAR(3), TIPCAC CHAR(1), NUMCAC INT, CLICAC INT, FECCAC DATETIME, ESTCAC CHAR(1), IVACAC CHAR(1), REQCAC CHAR(1), DCOCAC DECIMAL(19,6), DPPCAC DECIMAL(19,6), BRUCAC DECIMAL(19,6), IDCCAC DECIMAL(19,6), BAICAC DECIMAL(19,6), IIVCAC DECIMAL(19,6), IRECAC DECIMAL(19,6), TOTCAC DECIMAL(19,6), BA1CAC DECIMAL(19,6), IV1CAC DECIMAL(19,6), RQ1CAC DECIMAL(19,6), TXTCAC VARCHAR(60), NRECAC VARCHAR(20))",
        "DAC (DOCDAC CHAR(3), TIPDAC CHAR(1), CDCDAC INT, LINDAC INT, CODDAC VARCHAR(15), CANDAC DECIMAL(19,6), PREDAC DECIMAL(19,6), TOTDAC DECIMAL(19,6))",
        "NECFAB (CODNECFAB INT, USUNECFAB VARCHAR(10), ARTNECFAB VARCHAR(15), DESNECFAB VARCHAR(65), FABCNECFAB DECIMAL(19,6), FABPNECFAB DECIMAL(19,6))",
        "CFA (DOCCFA CHAR(3), TIPCFA CHAR(1), NUMCFA INT, ESTCFA CHAR(1), FECCFA DATETIME, HORCFA DECIMAL(6,2), ORICFA INT, DESCFA INT, EMPCFA VARCHAR(10), TXTCFA VARCHAR(60), PROCFA INT, CLICFA INT)",
        "DF1 (DOCDF1 CHAR(3), TIPDF1 CHAR(1), CFADF1 INT, LINDF1 INT, FECDF1 DATETIME, CODDF1 VARCHAR(15), DESDF1 VARCHAR(65), ALMDF1 INT, CANDF1 DECIMAL(19,6), PESDF1 DECIMAL(19,6), IMPDF1 DECIMAL(19,6), PVPDF1 DECIMAL(19,6))",
        "DF2 (DOCDF2 CHAR(3), TIPDF2 CHAR(1), CFADF2 INT, LINDF2 INT, DF1DF2 VARCHAR(15), CODDF2 VARCHAR(15), DESDF2 VARCHAR(65), ALMDF2 INT, CANDF2 DECIMAL(19,6), PESDF2 DECIMAL(19,6), PREDF2 DECIMAL(19,6), IMPDF2 DECIMAL(19,6), FECDF2 DATETIME)",
        "DES (ARTDES VARCHAR(15), CLIDES INT, TIPDES CHAR(1), LINDES INT, MATDES VARCHAR(15), CANDES DECIMAL(19,6), PESDES DECIMAL(19,6))"}

    Private Shared ReadOnly Claves As String() = {"ART CODART", "CAC DOCCAC|TIPCAC|NUMCAC", "DAC DOCDAC|TIPDAC|CDCDAC|LINDAC", "CFA DOCCFA|TIPCFA|NUMCFA",
                                                  "DF1 DOCDF1|TIPDF1|CFADF1|LINDF1", "DF2 DOCDF2|TIPDF2|CFADF2|LINDF2"}

    ''' <summary>A company NEGOCIO with the tables above, the counter procedure of the template,
    ''' the parameters the routines read, and the keys of the tables they save (as the FIC rows
    ''' of the CONFIG catalog give them at login).</summary>
    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        E("IF DB_ID('NEGOCIO') IS NOT NULL DROP DATABASE NEGOCIO", "master")
        E("CREATE DATABASE NEGOCIO", "master")
        For Each T As String In Tablas
            E("CREATE TABLE " & T)
        Next
        Dim Plantilla As String = IO.File.ReadAllText(Fichero_Programa("VACIA12.bak"))
        Dim Inicio As Integer = Plantilla.IndexOf("CREATE PROCEDURE PA_CONTADOR_ACU")
        E(Plantilla.Substring(Inicio, Plantilla.IndexOf(vbLf & "GO", Inicio) - Inicio))
        For Each P As String In {"IV1|21", "RQ1|5.2", "WAL|1", "FABTIPORD|FAB", "CFAALMORI|!P-WAL"}
            E("INSERT INTO PAR (USUPAR, CODPAR, VALPAR) VALUES ('XTODOS', '" & Split(P, "|")(0) & "', '" & Split(P, "|")(1) & "')")
        Next
        SqlServer = True
        Glo_Catalogo = "NEGOCIO"
        Glo_Usu = "ADMIN"
        SqlDatos = Conexion("NEGOCIO")
        Datos.Conecta(SqlDatos)
        Ejecutando_Tarea = True
        Avisa_Error = False
        Get_Par(False)
        Ds_Fic = New DataSet
        Clv = New DataSet
        For Each C As String In Claves
            Dim Tabla As New DataTable(Split(C, " ")(0))
            For Each Campo As String In Split(Split(C, " ")(1), "|")
                Tabla.Columns.Add(Campo)
            Next
            Clv.Tables.Add(Tabla)
        Next
    End Sub


    Private Shared Sub Albaran(ByVal Tip As String, ByVal Num As Integer, ByVal Iva As String)
        E("INSERT INTO CAC (DOCCAC, TIPCAC, NUMCAC, CLICAC, FECCAC, ESTCAC, IVACAC, REQCAC, DCOCAC, DPPCAC) VALUES ('ALB', '" & Tip & "', " & Num & ", 1, '03/02/2025', 'P', '" & Iva & "', 'N', 10, 0)")
        E("INSERT INTO DAC (DOCDAC, TIPDAC, CDCDAC, LINDAC, CODDAC, CANDAC, PREDAC, TOTDAC) VALUES ('ALB', '" & Tip & "', " & Num & ", 10, 'A1', 2, 50, 100)")
        E("INSERT INTO DAC (DOCDAC, TIPDAC, CDCDAC, LINDAC, CODDAC, CANDAC, PREDAC, TOTDAC) VALUES ('ALB', '" & Tip & "', " & Num & ", 20, '-', 1, 20, 20)")
    End Sub

    ''' <summary>J40: finishing a new delivery note works out its totals from its lines (10 %
    ''' commercial discount, VAT 21 of the company's parameters) and frees the user's edit lock.</summary>
    <Fact>
    Public Sub J40_Fin_Creacion_Doc_Calcula_Totales_Y_Desbloquea()
        E("INSERT INTO ART (CODART, DESART, IVAART) VALUES ('A1', 'UNO', '1')")
        Albaran("0", 7, "S")
        E("INSERT INTO BLQ (FICBLQ, DOCBLQ, TIPBLQ, NUMBLQ, USUBLQ) VALUES ('CAC', 'ALB', '0', 7, 'ADMIN')")
        Using Panta As New FR_MANT
            Dim Cabecera As DataRow = Panta.Fin_Creacion_Doc("E", "ALB", "0", "7", 0, Nothing, 0, 0, False, "")
            Assert.Equal(120D, CDec(Cabecera("BRUCAC")))
        End Using
        Assert.Equal(108D, CDec(E("SELECT BAICAC FROM CAC WHERE NUMCAC = 7")))
        Assert.Equal(130.68D, CDec(E("SELECT TOTCAC FROM CAC WHERE NUMCAC = 7")))
        Assert.Equal(0, CInt(E("SELECT COUNT(*) FROM BLQ")))
    End Sub

    ''' <summary>J41: a pending type-1 delivery note becomes type 0 with the next number of
    ''' counter 2, takes its lines and totals, and the old one is closed pointing at it.</summary>
    <Fact>
    Public Sub J41_Cambia_Tipo_Albaran_De_1_A_0()
        E("INSERT INTO CLI (CODCLI, NOMCLI, IVACLI, REQCLI) VALUES (1, 'CLIENTE', 'S', 'N')")
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (2, 40, 'ALBARANES')")
        Albaran("1", 5, "S")
        Using Panta As New FR_MANT
            Llama(Panta, "Cambia_Tipo_Albaran_Cliente_10", "", "ALB", "1", "5")
        End Using
        Assert.Equal(2, CInt(E("SELECT COUNT(*) FROM DAC WHERE TIPDAC = '0' AND CDCDAC = 41")))
        Assert.Equal(130.68D, CDec(E("SELECT TOTCAC FROM CAC WHERE TIPCAC = '0' AND NUMCAC = 41")))
        Assert.Equal("X", Trim(CStr(E("SELECT ESTCAC FROM CAC WHERE TIPCAC = '1' AND NUMCAC = 5"))))
        Assert.Equal("41", Trim(CStr(E("SELECT NRECAC FROM CAC WHERE TIPCAC = '1' AND NUMCAC = 5"))))
    End Sub

    ''' <summary>J43: a production need accepted by the user becomes an order numbered by counter
    ''' 96, whose product line gets the materials of its bill (DES) and their cost.</summary>
    <Fact>
    Public Sub J43_Orden_De_Fabricacion_Segun_Necesidades()
        E("INSERT INTO ART (CODART, DESART, IVAART, UPCART) VALUES ('M1', 'MATERIAL', '1', 1.5)")
        E("INSERT INTO DES (ARTDES, CLIDES, TIPDES, LINDES, MATDES, CANDES, PESDES) VALUES ('P1', 0, '0', 1, 'M1', 2, 0)")
        E("INSERT INTO ACU (DRNACU, NUMACU, DESACU) VALUES (96, 9, 'FABRICACION')")
        E("INSERT INTO NECFAB (CODNECFAB, USUNECFAB, ARTNECFAB, DESNECFAB, FABCNECFAB, FABPNECFAB) VALUES (1, 'ADMIN', 'P1', 'PRODUCTO', 3, 0)")
        Using Dialogos As New Contestador, Panta As New FR_MANT
            Panta.Genera_Ordenes_Segun_NecFab()
        End Using
        Assert.Equal("P", Trim(CStr(E("SELECT ESTCFA FROM CFA WHERE DOCCFA = 'FAB' AND NUMCFA = 10"))))
        Assert.Equal(6D, CDec(E("SELECT CANDF2 FROM DF2 WHERE CFADF2 = 10 AND DF1DF2 = 'P1' AND CODDF2 = 'M1'")))
        Assert.Equal(9D, CDec(E("SELECT IMPDF1 FROM DF1 WHERE CFADF1 = 10 AND CODDF1 = 'P1'")))
        Assert.Equal(0, CInt(E("SELECT COUNT(*) FROM NECFAB")))
    End Sub

    ''' <summary>J45: a spreadsheet whose first row names the columns loads its rows into the
    ''' table it is for, numbers as numbers.</summary>
    <Fact>
    Public Sub J45_Hoja_De_Calculo_A_Tabla()
        Dim Fichero As String = IO.Path.Combine(IO.Path.GetTempPath(), "NEGOCIO_ART.xlsx")
        Using Libro As New ClosedXML.Excel.XLWorkbook
            Dim Hoja = Libro.AddWorksheet("Hoja1")
            Hoja.Cell(1, 1).Value = "CODART" : Hoja.Cell(1, 2).Value = "DESART" : Hoja.Cell(1, 3).Value = "PV1ART"
            Hoja.Cell(2, 1).Value = "X1" : Hoja.Cell(2, 2).Value = "PRIMERO" : Hoja.Cell(2, 3).Value = 2.5
            Hoja.Cell(3, 1).Value = "X2" : Hoja.Cell(3, 2).Value = "SEGUNDO" : Hoja.Cell(3, 3).Value = 4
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
        Dim Precio, D1, D2, D3, D4 As Double, Especial As Boolean, Origen As String = ""
        Dim Calcula = Sub() Version7.Precios("E", "A1", 1, 1, "03/02/2025", "", "CAC", 0, 0, 1, 10, 8, 0, 0, 0, 0, "1", 0, 5, 2, 0,
                                             Precio, D1, D2, D3, D4, Especial, "", "", "", 0, 0, False, 0, Origen, 1)
        Calcula()
        Assert.Equal({8.0, 5.0}, {Precio, D1})
        E("INSERT INTO CLN (CLICLN, ARTCLN, NETCLN) VALUES (1, 'A1', 6.5)")
        Calcula()
        Assert.Equal({6.5, 0.0}, {Precio, D1})
        E("INSERT INTO CLA (CLICLA, CLFCLA, ARICLA, ARFCLA, FEICLA, FEFCLA, CAICLA, CAFCLA, NETCLA, DT1CLA) VALUES (1, 1, 'A', 'B', '01/01/2025', '31/12/2025', 0, 0, 4.25, 0)")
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
        Albaran("0", 8, "I")
        Dim Cabecera As DataRow = Version7.Actualiza_Totales_Doc("E", "ALB", "0", 8)
        Assert.Equal(108D, CDec(Cabecera("TOTCAC")))
        Assert.Equal(89.26D, CDec(Cabecera("BAICAC")))
        Assert.Null(Version7.Actualiza_Totales_Doc("E", "ALB", "0", 99))
    End Sub

End Class
