Imports System.Data.SqlClient

''' <summary>
''' The screen opener and the registry of open screens, the screen definitions read from the CONFIG
''' catalog (FRM, TXT, BOT, LIS, CUA, GRA, LBL, FIC, COL, TAM) and the per-user presets (CFGPRE),
''' the permissions per screen and the values screens hand to each other (Comm_*).
''' </summary>
Partial Module Comun_Publico

#Region "Screens open and what they hand to each other"
    Public Forms As New Formularios
    Public Pantalla_Activa As Short
    Public PantallaPrincipal As Boolean
    Public Last_Pantalla As String = ""
    Public Glo_PantaOriginal As String = ""
    Public Susti_Frm As Boolean

    ''' <summary>Screen to open next and its slot in Forms; FR_MANT_Load reads both.</summary>
    Public Comm_Pantalla As String = ""
    Public Comm_IdPantalla As Short
    ''' <summary>"origin|target|0|dst|src|..." asks target for values; target answers with "|1|".</summary>
    Public Comm_Envio As String = ""
    ''' <summary>Actions the screen named in Comm_Pantalla runs when it is activated.</summary>
    Public Comm_Pantalla_Acciones As String = ""
    Public Comm_Enfoque As String = ""
    Public Comm_Par1 As String = ""
    Public Comm_Par2 As String = ""
    Public Comm_Par3 As String = ""
    Public Comm_Par4 As String = ""
    Public Comm_Par5 As String = ""
    Public Comm_Par6 As String = ""
    Public Comm_UCFGACC As String = ""

    ''' <summary>Lists of screen names a query-only user may still use to add, delete or modify.</summary>
    Public Pantallas_Alt As String = ""
    Public Pantallas_Baj As String = ""
    Public Pantallas_Mod As String = ""
    ''' <summary>Screens this user may not open ("*": only the linked buttons of the start screen).</summary>
    Public Pantallas_No As String = ""
    ''' <summary>When set, the only screens on which this user may delete.</summary>
    Public Pantallas_NoBaj As String = ""

    Public Glo_AbriendoPantaPorTeclaTACTEC As Boolean
    Public Glo_PulsandoTeclaTACTEC As Boolean
    Public Glo_PantaTacTec As Short
    Public Glo_GestionFoco As Boolean
    Public Glo_No_Enfoque_Envia As Boolean
    Public Glo_TextoOriginal As String = ""
    Public UltimoSegundoTecleado As Date = Date.Now
    Public Glo_Cerrando As Boolean
#End Region

#Region "Screen definitions"
    Public DsFrm As New DataSet
    Public DsTXT As New DataSet
    Public DsBOT As New DataSet
    Public DsLIS As New DataSet
    Public DsCUA As New DataSet
    Public DsGRA As New DataSet
    Public DsLBL As New DataSet
    ''' <summary>Columns of the company tables (COL: FICCOL, NOMCOL).</summary>
    Public DsCOL As New DataSet
    ''' <summary>Fields whose @ reference reads the common row (TAM: NOMTXT).</summary>
    Public DsTAM As New DataSet
    ''' <summary>The user's screen presets (CFGPRE of the company: CLACFGPRE "TXT.screen.name.COLUMN" = VALCFGPRE).</summary>
    Public DsCFGPRE As New DataSet
    ''' <summary>Key columns of every table, one DataTable per table code (from FIC.CLAFIC).</summary>
    Public Clv As New DataSet
    ''' <summary>Empty-row schemas of the company tables, one DataTable per table code.</summary>
    Public Ds_Fic As New DataSet
    Public Config_ConnSql As String = ""

    ' Connection and user the definitions above were read for.
    Private Cargado_Para As String = ""
    Private Const Tablas_Pantalla As String = "FRM,TXT,BOT,LIS,CUA,GRA,LBL"
#End Region

#Region "Opener"
    ''' <summary>
    ''' Opens screen Pantalla as an FR_MANT. The screen gets a slot in Forms (its IdPantalla) unless
    ''' Sin_Registro, in which case its IdPantalla is -1. A screen kept in memory (Pantallas_Ram)
    ''' that is still open is shown again instead of built anew.
    ''' </summary>
    Public Function Abre_Form(ByVal Pantalla As String, ByVal Sin_Registro As Boolean, ByVal Modal As Boolean) As FR_MANT
        Dim Id As Short = -1
        Dim Panta As FR_MANT

        If Nada(Pantalla, False) Then Return Nothing
        Carga_Config_Pantallas()

        If Not Sin_Registro And InStr(Pantallas_Ram, Pantalla) > 0 Then
            Id = IForm(Pantalla)
            If Id <> -1 Then
                Panta = Forms(Id).Panta
                If Panta.WindowState = FormWindowState.Minimized Then Panta.WindowState = FormWindowState.Normal
                Comm_Pantalla = Pantalla
                If Modal Then
                    Panta.Hide()
                    Panta.ShowDialog()
                Else
                    Panta.Show()
                    Panta.Activate()
                End If
                Return Panta
            End If
        End If

        If Not Sin_Registro Then Id = Forms.Nuevo(Pantalla)
        Comm_Pantalla = Pantalla
        Comm_IdPantalla = Id
        Panta = New FR_MANT
        If Id <> -1 Then Forms(Id).Panta = Panta
        If Modal Then
            Panta.ShowDialog()
        Else
            Panta.Show()
        End If
        Return Panta
    End Function

    ''' <summary>Opens Pantalla and has it run Acciones once it is active.</summary>
    Public Function Abre_Pantalla(ByVal Pantalla As String, ByVal Acciones As String, ByVal Sin_Registro As Boolean, ByVal Modal As Boolean) As FR_MANT
        Comm_Pantalla_Acciones = Acciones
        Return Abre_Form(Pantalla, Sin_Registro, Modal)
    End Function

    ''' <summary>Slot in Forms of the open screen named Pantalla, or -1.</summary>
    Public Function IForm(ByVal Pantalla As String) As Short
        Dim I As Integer
        For I = 1 To UBound(Forms)
            If Forms(I).Nombre = Pantalla AndAlso Forms(I).Panta IsNot Nothing AndAlso Forms(I).Estado <> "X" Then Return CShort(I)
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Replaces each screen name in Texto by its company version: the CFGPRE preset
    ''' "FRM.name.SUSTITUYE" of this user names the screen to open instead.
    ''' </summary>
    Public Function Sustituye_Pantalla(ByVal Texto As String) As String
        Dim Fila As DataRow
        Dim Clave() As String
        If DsCFGPRE.Tables.Count = 0 Then Return Texto
        For Each Fila In DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE 'FRM.*'", "USUCFGPRE")
            Clave = Split(Cadena(Fila("CLACFGPRE")), ".")
            If UBound(Clave) = 2 AndAlso Clave(2) = "SUSTITUYE" AndAlso Cadena(Fila("VALCFGPRE")) <> "" Then
                Texto = Reemplaza_Pantalla(Texto, Clave(1), Cadena(Fila("VALCFGPRE")))
            End If
        Next
        Return Texto
    End Function

    Private Function Reemplaza_Pantalla(ByVal Texto As String, ByVal Nombre As String, ByVal Otra As String) As String
        Dim Partes() As String = Split(Texto, "|")
        For I As Integer = 0 To UBound(Partes)
            If Partes(I) = Nombre Then Partes(I) = Otra
        Next
        Return Join(Partes, "|")
    End Function

    ''' <summary>False when this user may not open Pantalla (Pantallas_No lists it).</summary>
    Public Function Pantalla_Autorizada(ByVal Pantalla As String) As Boolean
        Dim Nombre As String
        If Nada(Pantalla, False) Or Pantallas_No = "" Or Pantallas_No = "*" Then Return True
        Nombre = Get_Campos(Pantalla)(1)
        Return InStr("," & Pantallas_No & ",", "," & Nombre & ",") = 0
    End Function
#End Region

#Region "Loaders"
    ''' <summary>
    ''' Connection string of the CONFIG catalog: the company connection pointed at catalog CONFIG.
    ''' </summary>
    Public Function Conexion_Config_Sql() As String
        If Config_ConnSql = "" AndAlso Cnn_Empresa() <> "" Then
            Config_ConnSql = System.Text.RegularExpressions.Regex.Replace(Cnn_Empresa(), "(Initial Catalog|Database)\s*=\s*[^;]*", "Initial Catalog=CONFIG", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Right(Config_ConnSql, 1) <> ";" Then Config_ConnSql = Config_ConnSql & ";"
        End If
        Return Config_ConnSql
    End Function

    ''' <summary>Connection string of the open company.</summary>
    Private Function Cnn_Empresa() As String
        If SqlDatos <> "" Then Return SqlDatos
        Return Glo_ConnStr
    End Function

    ''' <summary>Reads one SELECT with parameters (@P0, @P1 ...) into a DataSet.</summary>
    Public Function Lee_Sql(ByVal Sentencia As String, ByVal ConnStr As String, ByVal ParamArray Valores() As Object) As DataSet
        Dim Ds As New DataSet
        Using Co As New SqlConnection(ConnStr), Ad As New SqlDataAdapter(Sentencia, Co)
            For I As Integer = 0 To UBound(Valores)
                Ad.SelectCommand.Parameters.AddWithValue("@P" & I, Valores(I))
            Next
            Ad.Fill(Ds)
        End Using
        Return Ds
    End Function

    ''' <summary>
    ''' Loads, once per company and user, what every screen reads: the empty definition tables, the
    ''' keys per table (Clv), the columns (DsCOL), TAM, the user's presets (DsCFGPRE, whose keys
    ''' PANTALLAS_ALT, PANTALLAS_BAJ, PANTALLAS_MOD, PANTALLAS_NO and PANTALLAS_NOBAJ hold the
    ''' screen lists of the same names) and whether the user has screens read aloud (USU.INVUSU).
    ''' </summary>
    Public Sub Carga_Config_Pantallas()
        Dim Cnn As String = Conexion_Config_Sql()
        Dim Ds As DataSet
        Dim Tabla As DataTable
        If Cnn = "" Or Cargado_Para = Cnn & "|" & Glo_Usu Then Exit Sub

        For Each Nombre As String In Split(Tablas_Pantalla, ",")
            Ds = Lee_Sql("SELECT * FROM " & Nombre & " WHERE 1 = 0", Cnn)
            Prepara_Tabla(Ds.Tables(0), Nombre)
            Dataset_Pantalla(Nombre).Tables.Clear()
            Dataset_Pantalla(Nombre).Tables.Add(Ds.Tables(0).Copy)
        Next

        Clv = New DataSet
        For Each Fila As DataRow In Lee_Sql("SELECT CODFIC, CLAFIC FROM FIC", Cnn).Tables(0).Rows
            Tabla = New DataTable(Trim(Cadena(Fila("CODFIC"))))
            For Each Campo As String In Split(Cadena(Fila("CLAFIC")), "|")
                If Trim(Campo) <> "" Then Tabla.Columns.Add(Trim(Campo))
            Next
            Clv.Tables.Add(Tabla)
        Next
        DsCOL = Lee_Sql("SELECT FICCOL, NOMCOL FROM COL", Cnn)
        DsTAM = Lee_Sql("SELECT NOMTXT FROM TAM", Cnn)
        Ds_Fic = New DataSet

        If Cnn_Empresa() <> "" Then
            DsCFGPRE = Lee_Sql("SELECT USUCFGPRE, CLACFGPRE, VALCFGPRE FROM CFGPRE WHERE USUCFGPRE = @P0 OR ISNULL(USUCFGPRE, '') = ''", Cnn_Empresa(), Glo_Usu)
            For Each Fila As DataRow In DsCFGPRE.Tables(0).Rows
                Fila("USUCFGPRE") = Trim(Cadena(Fila("USUCFGPRE")))
                Fila("CLACFGPRE") = Trim(Cadena(Fila("CLACFGPRE")))
            Next
            Susti_Frm = DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE 'FRM.*' AND CLACFGPRE LIKE '*.SUSTITUYE'").Length > 0
            Carga_Permisos_Pantallas()
        End If
        Cargado_Para = Cnn & "|" & Glo_Usu
    End Sub

    Private Sub Carga_Permisos_Pantallas()
        Dim Ds As DataSet = Lee_Sql("SELECT * FROM USU WHERE CODUSU = @P0", Cnn_Empresa(), Glo_Usu)
        Pantallas_Alt = Preset_Usuario("PANTALLAS_ALT")
        Pantallas_Baj = Preset_Usuario("PANTALLAS_BAJ")
        Pantallas_Mod = Preset_Usuario("PANTALLAS_MOD")
        Pantallas_No = Preset_Usuario("PANTALLAS_NO")
        Pantallas_NoBaj = Preset_Usuario("PANTALLAS_NOBAJ")
        Invidente = False
        If Ds.Tables(0).Rows.Count > 0 AndAlso Ds.Tables(0).Columns.IndexOf("INVUSU") <> -1 Then
            Invidente = Cadena(Ds.Tables(0).Rows(0)("INVUSU")) = "S"
        End If
    End Sub

    ''' <summary>Value of the user's CFGPRE preset Clave; the user's own row wins over one for all users.</summary>
    Private Function Preset_Usuario(ByVal Clave As String) As String
        Dim Filas() As DataRow = DsCFGPRE.Tables(0).Select("CLACFGPRE = '" & Clave & "'", "USUCFGPRE")
        If Filas.Length = 0 Then Return ""
        Return Trim(Cadena(Filas(Filas.Length - 1)("VALCFGPRE")))
    End Function

    Private Function Dataset_Pantalla(ByVal Tabla As String) As DataSet
        Select Case Tabla
            Case "FRM" : Return DsFrm
            Case "TXT" : Return DsTXT
            Case "BOT" : Return DsBOT
            Case "LIS" : Return DsLIS
            Case "CUA" : Return DsCUA
            Case "GRA" : Return DsGRA
            Case Else : Return DsLBL
        End Select
    End Function

    ''' <summary>TXT and BOT rows carry AMED, the raw value a custom-made (AME) change gave them.</summary>
    Private Sub Prepara_Tabla(ByVal Tabla As DataTable, ByVal Nombre As String)
        If (Nombre = "TXT" Or Nombre = "BOT") AndAlso Tabla.Columns.IndexOf("AMED") = -1 Then Tabla.Columns.Add("AMED", GetType(String))
        For Each Col As DataColumn In Tabla.Columns
            Col.ReadOnly = False
            Col.MaxLength = -1
        Next
    End Sub

    ''' <summary>
    ''' Reads the definition rows of screen Pantalla (FRM, TXT, BOT, LIS, CUA, GRA, LBL) into the
    ''' screen datasets, with the user's CFGPRE presets "table.screen.name.COLUMN" applied. Rows of
    ''' the screen already loaded are kept unless Recarga.
    ''' </summary>
    Public Sub Carga_Panta_Config(ByVal Pantalla As String, ByVal Recarga As Boolean)
        Dim Cnn As String
        Dim Ds As DataSet
        Dim Destino As DataTable
        Dim Fila As DataRow
        Carga_Config_Pantallas()
        Cnn = Conexion_Config_Sql()
        If Cnn = "" Then Exit Sub

        If Not Recarga AndAlso DsFrm.Tables.Count > 0 AndAlso DsFrm.Tables(0).Select("NOMFRM = '" & Replace(Pantalla, "'", "''") & "'").Length > 0 Then Exit Sub

        For Each Nombre As String In Split(Tablas_Pantalla, ",")
            Destino = Dataset_Pantalla(Nombre).Tables(0)
            For Each Fila In Destino.Select(Columna_Pantalla(Nombre) & " = '" & Replace(Pantalla, "'", "''") & "'")
                Destino.Rows.Remove(Fila)
            Next
            Ds = Lee_Sql("SELECT * FROM " & Nombre & " WHERE " & Columna_Pantalla(Nombre) & " = @P0", Cnn, Pantalla)
            For Each Fila In Ds.Tables(0).Rows
                Destino.ImportRow(Fila)
            Next
            Aplica_Cfgpre(Nombre, Pantalla, Destino)
        Next
    End Sub

    Private Function Columna_Pantalla(ByVal Tabla As String) As String
        If Tabla = "FRM" Then Return "NOMFRM"
        Return "FRM" & Tabla
    End Function

    Private Sub Aplica_Cfgpre(ByVal Tabla As String, ByVal Pantalla As String, ByVal Destino As DataTable)
        Dim Clave() As String
        Dim Filas() As DataRow
        If DsCFGPRE.Tables.Count = 0 Then Exit Sub
        For Each Pre As DataRow In DsCFGPRE.Tables(0).Select("CLACFGPRE LIKE '" & Tabla & "." & Replace(Pantalla, "'", "''") & ".*'", "USUCFGPRE")
            Clave = Split(Cadena(Pre("CLACFGPRE")), ".")
            If UBound(Clave) <> 3 OrElse Destino.Columns.IndexOf(Clave(3)) = -1 Then Continue For
            If Tabla = "FRM" Then
                Filas = Destino.Select("NOMFRM = '" & Replace(Pantalla, "'", "''") & "'")
            Else
                Filas = Destino.Select("FRM" & Tabla & " = '" & Replace(Pantalla, "'", "''") & "' AND NOM" & Tabla & " = '" & Replace(Clave(2), "'", "''") & "'")
            End If
            For Each Fila As DataRow In Filas
                Fila(Clave(3)) = Pre("VALCFGPRE")
            Next
        Next
    End Sub
#End Region

#Region "Licence"
    ''' <summary>Licence number of this installation; empty while no licence is registered.</summary>
    Public Glo_Licencia As String = ""

    ''' <summary>Asks the licence server whether this installation's licence covers screen Pantalla.</summary>
    Public Function Check_Licen(ByVal Pantalla As String) As Boolean
        Return Servidor_Licencias.Pantalla_Con_Licencia(Glo_Licencia, Cat_Prg, Pantalla)
    End Function
#End Region

End Module
