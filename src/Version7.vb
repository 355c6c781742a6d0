Imports System.IO

' Module Version7: helpers of the start path and of the screens (folder names, the password
' field of SOFYSSQL.TXT, colours, rows without nulls, the licence update).
Partial Module Version7

    '--- The password field of SOFYSSQL.TXT. The file stores it encoded, marked by "##" at its
    '--- start: each byte of the password is mixed with the catalog name, and the result is
    '--- written as hexadecimal digits. The catalog name decodes it again.
    Private Function Clave_Catalogo(ByVal Catalogo As String) As Byte()
        Dim Clave() As Byte = Text.Encoding.UTF8.GetBytes(UCase(Trim(Catalogo)))
        If Clave.Length = 0 Then Clave = {83}
        Return Clave
    End Function

    Private Function Mezcla(ByVal Dato As Byte, ByVal Clave() As Byte, ByVal Pos As Integer) As Byte
        Return CByte(Dato Xor Clave(Pos Mod Clave.Length) Xor ((Pos * 7 + 13) And 255))
    End Function

    ''' <summary>The password as SOFYSSQL.TXT stores it: "##" and the encoded bytes.</summary>
    Public Function Mod_Catalogo_Usuario_Password(ByVal Catalogo As String, ByVal Password As String) As String
        If Mid(Password, 1, 2) = "##" Then Return Password
        Dim Clave() As Byte = Clave_Catalogo(Catalogo)
        Dim Datos() As Byte = Text.Encoding.UTF8.GetBytes(Password)
        Dim Res As New Text.StringBuilder("##")
        For I As Integer = 0 To Datos.Length - 1
            Res.Append(Mezcla(Datos(I), Clave, I).ToString("X2"))
        Next
        Return Res.ToString()
    End Function

    ''' <summary>The plain password of a "##" field of SOFYSSQL.TXT; other text comes back as it is.</summary>
    Public Function Des_Catalogo_Usuario_Password(ByVal Catalogo As String, ByVal Password As String) As String
        Dim P As Integer = InStr(Password, "##")
        If P = 0 Then Return Password
        Dim Hex As String = Mid(Password, P + 2).Trim()
        If Hex.Length Mod 2 <> 0 Then Return Password
        Dim Clave() As Byte = Clave_Catalogo(Catalogo)
        Dim Datos(Hex.Length \ 2 - 1) As Byte
        For I As Integer = 0 To Datos.Length - 1
            Dim B As Byte
            If Not Byte.TryParse(Hex.Substring(I * 2, 2), Globalization.NumberStyles.HexNumber, Nothing, B) Then Return Password
            Datos(I) = Mezcla(B, Clave, I)
        Next
        Return Text.Encoding.UTF8.GetString(Datos)
    End Function

    ''' <summary>True when the folder a path ends with has a name of 8 characters at most, made of
    ''' letters, digits and "_" (no spaces or punctuation).</summary>
    Public Function Arj_Compatible(ByVal Ruta As String) As Boolean
        Dim Nombre As String = Nombre_Fichero(Ruta)
        If Nombre = "" Or Len(Nombre) > 8 Then Return False
        For Each C As Char In Nombre
            If Not (Char.IsLetterOrDigit(C) Or C = "_"c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Waits the given seconds; with Atiende the screens keep answering meanwhile.</summary>
    Public Sub Retardo(ByVal Segundos As Double, Optional ByVal Atiende As Boolean = False)
        Dim Fin As Date = Date.Now.AddSeconds(Segundos)
        Do While Date.Now < Fin
            If Atiende Then Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>The folders that match Patron ("folder\name*"), with their path, from index 1.</summary>
    Public Function Directorios(ByVal Patron As String, ByVal Carpeta As String) As String()
        Dim Lista As New List(Of String)
        Lista.Add("")
        Dim Donde As String = Path_Fichero(Patron)
        If Donde = "" Then Donde = Carpeta
        If Directory.Exists(Donde) Then
            For Each D As String In Directory.GetDirectories(Donde, Nombre_Fichero(Patron))
                Lista.Add(Donde & Path.GetFileName(D))
            Next
        End If
        Return Lista.ToArray()
    End Function

    ''' <summary>Fills the nulls of a row: text with "" (with Textos), numbers with 0, dates with
    ''' today (with Fechas); the columns of the comma list Excepto keep their nulls.</summary>
    Public Sub QuitarNulos(ByVal Fila As DataRow, Optional ByVal Textos As Boolean = True, Optional ByVal Fechas As Boolean = False, Optional ByVal Excepto As String = "")
        If Fila Is Nothing Then Exit Sub
        Dim Fuera As String = "," & UCase(Excepto) & ","
        For Each Col As DataColumn In Fila.Table.Columns
            If Col.ReadOnly Or Not IsDBNull(Fila(Col)) Then Continue For
            If InStr(Fuera, "," & UCase(Col.ColumnName) & ",") > 0 Then Continue For
            Select Case Type.GetTypeCode(Col.DataType)
                Case TypeCode.String, TypeCode.Char
                    If Textos Then Fila(Col) = ""
                Case TypeCode.DateTime
                    If Fechas Then Fila(Col) = Date.Today
                Case TypeCode.Boolean
                    Fila(Col) = False
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Decimal, TypeCode.Double, TypeCode.Single,
                     TypeCode.SByte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                    Fila(Col) = 0
            End Select
        Next
    End Sub

    '--- Colours: the screens give colours as three-digit codes. The codes the program itself uses
    '--- have the colours of the table below; any other code is read as red, green and blue on a
    '--- scale of 0 to 9 ("930" is orange). "000" and an empty code give the control colour.
    Private ReadOnly Paleta As New Dictionary(Of String, Color) From {
        {"501", Color.White}, {"502", Color.FromArgb(44, 62, 80)}, {"503", Color.SteelBlue},
        {"504", Color.Black}, {"505", Color.Gainsboro}, {"506", Color.Black}, {"507", Color.White},
        {"508", Color.Black}, {"509", Color.White}, {"510", Color.Black}, {"511", Color.LightGray},
        {"561", Color.LightYellow}, {"801", Color.LightSteelBlue}, {"802", Color.LightGreen},
        {"803", Color.AliceBlue}, {"805", Color.LightYellow}}

    ''' <summary>The colour of a three-digit colour code. Que and Pantalla name where it is used.</summary>
    Public Function MiColor(ByVal Codigo As Object, Optional ByVal Que As String = "", Optional ByVal Pantalla As String = "") As Color
        Dim C As String = Trim(Cadena(Codigo))
        If C = "" Or C = "000" Then Return SystemColors.Control
        If Paleta.ContainsKey(C) Then Return Paleta(C)
        If C.Length = 3 AndAlso IsNumeric(C) Then
            Return Color.FromArgb(CInt(C.Substring(0, 1)) * 255 \ 9, CInt(C.Substring(1, 1)) * 255 \ 9, CInt(C.Substring(2, 1)) * 255 \ 9)
        End If
        Depura("Color " & C & " incorrecto en " & Que & " " & Pantalla, False)
        Return SystemColors.Control
    End Function

    ''' <summary>A brush of the colour of a three-digit colour code (see MiColor).</summary>
    Public Function MiBrocha(ByVal Codigo As Object, Optional ByVal Que As String = "", Optional ByVal Pantalla As String = "") As Brush
        Return New SolidBrush(MiColor(Codigo, Que, Pantalla))
    End Function

    ''' <summary>Moves the screen configuration (CONFIG) to the shared CONFIGCLI catalog of the
    ''' virtual server, which the setting ServidorVirtual names.</summary>
    Public Sub Usa_CONFIGCLI_ServidorVirtual()
        Config_ConnSql = "Data Source=" & My.Settings.ServidorVirtual & ";Initial Catalog=CONFIGCLI;User ID=userconfigcli;Password=<CONFIGCLI_PASSWORD>;Workstation ID=" & Glo_Usu
        Config_Sql = True
    End Sub

    ''' <summary>Asks for the technical service's key of the day. No key is made for it here, so
    ''' every answer is refused.</summary>
    Public Function Clave_Diaria(ByVal Pregunta As String) As Boolean
        Dim Respuesta As String = InputBox(Pregunta, "CLAVE")
        If Respuesta <> "" Then MsgBox("Clave errónea")
        Return False
    End Function

    ''' <summary>The licence update of this workstation ("Comprobando licencia"): it asks the
    ''' licence server for the workstation's licence. The licence server can't be reached from
    ''' here: Licencia_Del_Puesto below stands in for it and refuses every request, so no licence
    ''' is granted and the licence check of the screens stays in force.</summary>
    Public Sub Actualiza_Pto(ByVal ConnStr As String)
        If Not Licencia_Del_Puesto(Environment.MachineName, Glo_Catalogo) Then
            Depura("Licencia: el servidor de licencias no concede licencia al puesto " & Environment.MachineName & " en " & Glo_Catalogo, False)
        End If
    End Sub

    ' Stand-in for the licence server's answer to a workstation: it always refuses.
    Private Function Licencia_Del_Puesto(ByVal Puesto As String, ByVal Catalogo As String) As Boolean
        Return False
    End Function

End Module
