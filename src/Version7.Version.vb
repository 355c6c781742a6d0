Partial Module Version7

    ''' <summary>
    ''' Turns every trigger of the database on (Activa) or off, table by table, before and after bulk
    ''' work that must not fire them. ConnStr names another database; "" is the company's. Access has
    ''' no triggers.
    ''' </summary>
    Public Sub Triggers(ByVal Activa As Boolean, Optional ByVal ConnStr As String = "")
        Dim Ds As DataSet
        Dim Fila As DataRow
        If Not SqlServer Then Exit Sub
        Ds = Datos.Sel("SELECT DISTINCT OBJECT_NAME(PARENT_OBJ) AS TABLA FROM SYSOBJECTS WHERE XTYPE = 'TR'", "", ConnStr, False)
        If Ds.Tables.Count = 0 Then Exit Sub
        For Each Fila In Ds.Tables(0).Rows
            Datos.Sql("ALTER TABLE [" & Fila("TABLA") & "] " & If(Activa, "ENABLE", "DISABLE") & " TRIGGER ALL", ConnStr, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Turns the integrity rules on (Activa) or off, one by one: the CHECK rules always, the foreign
    ''' keys too when Foraneas. Turned on again they hold for rows written later; rows already stored
    ''' are not checked. ConnStr names another database; "" is the company's.
    ''' </summary>
    Public Sub Restricciones(ByVal Activa As Boolean, ByVal Foraneas As Boolean, Optional ByVal ConnStr As String = "")
        Dim Ds As DataSet
        Dim Fila As DataRow
        If Not SqlServer Then Exit Sub
        Ds = Datos.Sel("SELECT OBJECT_NAME(PARENT_OBJ) AS TABLA, NAME FROM SYSOBJECTS WHERE XTYPE = 'C'" & If(Foraneas, " OR XTYPE = 'F'", ""), "", ConnStr, False)
        If Ds.Tables.Count = 0 Then Exit Sub
        For Each Fila In Ds.Tables(0).Rows
            Datos.Sql("ALTER TABLE [" & Fila("TABLA") & "] " & If(Activa, "CHECK", "NOCHECK") & " CONSTRAINT [" & Fila("NAME") & "]", ConnStr, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Turns the triggers and every integrity rule off (Deshabilita) or on again around a bulk
    ''' change. The calls come in pairs; Clave names the pair in the log.
    ''' </summary>
    Public Sub Deshabilita_Tri_Res(ByVal Clave As String, ByVal Deshabilita As Boolean)
        Depura("Triggers y restricciones " & If(Deshabilita, "desactivados ", "activados ") & Clave, False)
        Triggers(Not Deshabilita)
        Restricciones(Not Deshabilita, True)
    End Sub

    ''' <summary>
    ''' Puts the database right after bulk work that switched its checks off (the data transfers): each
    ''' "S" asks for one thing: the triggers on again, the header/line views rebuilt, the integrity
    ''' rules on again, the version 8 checks of types, indexes and defaults, the log file reduced.
    ''' With a screen (IdPanta) its message line shows Aviso while it works.
    ''' </summary>
    Public Sub Comprobacion(ByVal Activa_Triggers As String, ByVal Rehace_Vistas As String, ByVal Activa_Restricciones As String, ByVal Comprueba_Tipos As String, ByVal Reduce_Log As String, Optional ByVal Aviso As String = "", Optional ByVal IdPanta As Short = 0)
        If IdPanta > 0 And Aviso <> "" Then
            Forms(IdPanta).Panta.Msg1.Text = Aviso
            System.Windows.Forms.Application.DoEvents()
        End If
        If Activa_Triggers = "S" Then Triggers(True)
        If Rehace_Vistas = "S" Then Version8.Views()
        If Activa_Restricciones = "S" Then Restricciones(True, True)
        If Comprueba_Tipos = "S" Then Version8.Comprobaciones_V8()
        If Reduce_Log = "S" Then Reduce_Log_Mdf(False)
    End Sub

    ''' <summary>
    ''' Gives back to the disk the room a large change leaves unused in the company's database: the
    ''' log file, and with Datos_Tambien the data file too. Only SQL Server keeps these files.
    ''' </summary>
    Public Sub Reduce_Log_Mdf(ByVal Datos_Tambien As Boolean)
        If Not SqlServer Then Exit Sub
        Datos.Sql("DBCC SHRINKFILE (2)", "", False, False)
        If Datos_Tambien Then Datos.Sql("DBCC SHRINKFILE (1)", "", False, False)
    End Sub

    ''' <summary>
    ''' Adds a company setting (a PAR row for every user, XTODOS) unless one with that code exists; an
    ''' existing setting keeps its value. With Avisa a failure is shown to the user.
    ''' </summary>
    Public Sub Nuevo_Par(ByVal Codigo As String, ByVal Valor As String, ByVal Nombre As String, Optional ByVal Avisa As Boolean = False)
        If Datos.Sel_Parametros("SELECT CODPAR FROM PAR WHERE CODPAR = @P0", Codigo).Tables(0).Rows.Count > 0 Then Exit Sub
        If Datos.Sql_Parametros("INSERT INTO PAR (USUPAR, CODPAR, NOMPAR, VALPAR) VALUES ('XTODOS', @P0, @P1, @P2)", Codigo, Nombre, Valor) < 0 And Avisa Then
            MsgBox("AVISO: No se pudo crear el parámetro " & Codigo)
        End If
    End Sub

    ''' <summary>
    ''' Stores a value in a company setting, adding the setting (for every user) when it is missing, and
    ''' in the settings already loaded (Par_Tab), so Par gives it from then on.
    ''' </summary>
    Public Sub Graba_Par(ByVal Codigo As String, ByVal Valor As String)
        If Datos.Sql_Parametros("UPDATE PAR SET VALPAR = @P0 WHERE CODPAR = @P1", Valor, Codigo) = 0 Then
            Datos.Sql_Parametros("INSERT INTO PAR (USUPAR, CODPAR, NOMPAR, VALPAR) VALUES ('XTODOS', @P0, @P1, @P2)", Codigo, Codigo, Valor)
        End If
        If Not Par_Tab.Columns.Contains(UCase(Codigo)) Then Par_Tab.Columns.Add(UCase(Codigo))
        Par_Tab.Columns(UCase(Codigo)).Caption = Valor
    End Sub

    ''' <summary>
    ''' Changes a saved preference of a user (CFGPRE: user, key, value). Accion PON stores as its value
    ''' the given pieces joined with commas (empty pieces left out), adding the preference when
    ''' missing; an empty value blanks it. Other actions leave it as it is.
    ''' </summary>
    Public Sub Modifica_CfgPre(ByVal Usuario As String, ByVal Clave As String, ByVal Valor1 As String, ByVal Valor2 As String, ByVal Valor3 As String, ByVal Valor4 As String, ByVal Accion As String, ByVal Valor5 As String)
        Dim Valor As String = ""
        Dim Pieza As String
        If Accion <> "PON" Then Exit Sub
        For Each Pieza In New String() {Valor1, Valor2, Valor3, Valor4, Valor5}
            If Pieza <> "" Then Valor = Valor & IIf(Valor = "", "", ",") & Pieza
        Next
        If Datos.Sql_Parametros("UPDATE CFGPRE SET VALCFGPRE = @P0 WHERE USUCFGPRE = @P1 AND CLACFGPRE = @P2", Valor, Usuario, Clave) = 0 Then
            Datos.Sql_Parametros("INSERT INTO CFGPRE (USUCFGPRE, CLACFGPRE, VALCFGPRE) VALUES (@P0, @P1, @P2)", Usuario, Clave, Valor)
        End If
    End Sub

    ''' <summary>
    ''' Makes sure every fixed asset (INM) has its monthly depreciation row (INMM) for the working year
    ''' (setting ANO): the cost (COSINM) spread evenly over its years of use (ANOINM), and that year's
    ''' part over the months from Mes_Inicio to December. Rows already there keep their amounts.
    ''' </summary>
    Public Sub Comprueba_Amortizacion(ByVal Mes_Inicio As Integer)
        Dim Ds As DataSet
        Dim Fila As DataRow
        Dim Anio As Integer = CInt(Val(Par("ANO")))
        Dim Cuota As Double
        Dim Meses(11) As Object
        Dim m As Integer
        If Anio = 0 Then Anio = Year(Now)
        Ds = Datos.Sel("SELECT CODINM, COSINM, ANOINM FROM INM", "", "", False)
        If Ds.Tables.Count = 0 Then Exit Sub
        For Each Fila In Ds.Tables(0).Rows
            If Datos.Sel_Parametros("SELECT CODINMM FROM INMM WHERE CODINMM = @P0 AND ANOINMM = @P1", Cadena(Fila("CODINM")), Anio).Tables(0).Rows.Count = 0 Then
                Cuota = 0
                If Valor(Fila("ANOINM")) > 0 Then Cuota = Math.Round(Valor(Fila("COSINM")) / Valor(Fila("ANOINM")) / (13 - Mes_Inicio), 2)
                For m = 1 To 12
                    Meses(m - 1) = IIf(m >= Mes_Inicio, Cuota, 0)
                Next
                Datos.Sql_Parametros("INSERT INTO INMM (CODINMM, ANOINMM, M01INMM, M02INMM, M03INMM, M04INMM, M05INMM, M06INMM, M07INMM, M08INMM, M09INMM, M10INMM, M11INMM, M12INMM) VALUES (@P0, @P1, @P2, @P3, @P4, @P5, @P6, @P7, @P8, @P9, @P10, @P11, @P12, @P13)",
                               Cadena(Fila("CODINM")), Anio, Meses(0), Meses(1), Meses(2), Meses(3), Meses(4), Meses(5), Meses(6), Meses(7), Meses(8), Meses(9), Meses(10), Meses(11))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills an empty local CONFIGCLI with the configuration shipped beside the program (the CONFIG
    ''' catalog's script CONFIG.SQL), restored over it; the screen IdPanta shows the progress.
    ''' </summary>
    Public Sub Carga_Config_bak(ByVal IdPanta As Short)
        Forms(IdPanta).Panta.Msg1.Text = "Cargando configuración inicial "
        System.Windows.Forms.Application.DoEvents()
        Datos.Sql("RESTORE DATABASE CONFIGCLI FROM DISK = '" & Replace(WsofysPath & "\CONFIG.SQL", "'", "''") & "' WITH REPLACE", "", False, True)
    End Sub

End Module
