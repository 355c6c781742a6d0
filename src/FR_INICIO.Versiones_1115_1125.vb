' Upgrade steps that move a database schema forward one release at a time, from 11.15 through
' 11.25, each as a method of the startup form. Every step derives its target version from the
' shared MiVersion and stamps the VERSION table with an X-prefixed copy of the current version. It
' then applies its table and column changes through Sql, mostly wrapped by Arregla_Sql, and often
' rebuilds views with Version8.Views. Finally it stores the new number in both MiVersion and
' VERSION. Later steps depend on earlier ones: the 11.19 to 11.20 step alters the ARTTEC table
' that the 11.18 to 11.19 step creates, so they must run in ascending order.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Net.Mail
Imports WinSCP
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Microsoft.VisualBasic.FileIO
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "Version 11.24. Creacion de la 11.25"
    ''' <summary>
    ''' Moves 11.24 to 11.25 by adding a one-character column to CLI and another to PRO. Here the
    ''' Sql and Depura calls pass explicit extra arguments, as the 11.20 to 11.21 step also does,
    ''' while the other steps rely on the defaults.
    ''' </summary>
    Public Sub Version_1124_1125()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        ' The target comes from MiVersion, not from the method name. Characters 3 to 6 are read
        ' with Val, incremented and padded back to four digits, and the first two characters are
        ' kept as a prefix. For a value such as '041124' this gives 1125 and Nueva2 '041125'.
        ' Because Val returns 0 for non-digits, a malformed value would give '0001' after the
        ' prefix.
        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        ' The stored version is overwritten with 'X' plus the old number before any schema change.
        ' Only the final UPDATE replaces it with the clean new number, so a stored value that
        ' still starts with X shows that this step never reached its end.
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and wait cursor appear before the schema statements block
        ' the form's thread.
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.24 a la 11.25

        If Not Se_Sustituye_Tabla("CLI") Then
            ' Each column is added only when Se_Sustituye_Tabla returns False for that table; when
            ' it returns True, the ALTER is skipped for that table.
            Sql(Arregla_Sql("ALTER TABLE CLI ADD MARCADOCLI CHAR(1)"), "", False, True)
        End If
        If Not Se_Sustituye_Tabla("PRO") Then
            Sql(Arregla_Sql("ALTER TABLE PRO ADD MARCADOPRO CHAR(1)"), "", False, True)
        End If

        ' Views are rebuilt only after every column change in this step, so they are built against
        ' the already altered tables.
        Version8.Views()

        ' Updating MiVersion is what lets a following step derive its own target from this step's
        ' result rather than from the old number.
        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.22. Creacion de la 11.23"
    ''' <summary>
    ''' Moves 11.22 to 11.23 by adding four columns to POR: one INTEGER and three DECIMAL.
    ''' </summary>
    Public Sub Version_1122_1123()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.22 a la 11.23

        'Agrego Formapagpor
        If Not Se_Sustituye_Tabla("POR") Then
            ' The same POR guard is evaluated again before each of the four ALTERs, so each column
            ' follows the Se_Sustituye_Tabla result on its own.
            Sql(Arregla_Sql("ALTER TABLE POR ADD FPAC01POR INTEGER"))
        End If
        If Not Se_Sustituye_Tabla("POR") Then
            Sql(Arregla_Sql("ALTER TABLE POR ADD FPAI01POR DECIMAL"))
        End If
        If Not Se_Sustituye_Tabla("POR") Then
            Sql(Arregla_Sql("ALTER TABLE POR ADD IMPI01POR DECIMAL"))
        End If
        If Not Se_Sustituye_Tabla("POR") Then
            Sql(Arregla_Sql("ALTER TABLE POR ADD IMPP01POR DECIMAL"))
        End If



        Version8.Views()

        MiVersion = Nueva2
        ' The X-prefixed marker written at the start is replaced here, and only here, with the
        ' plain new number.
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.23. Creacion de la 11.24"
    ''' <summary>
    ''' Moves 11.23 to 11.24 by adding a three-character SIICLV column to each of CAS, CFC and CFP.
    ''' Each ALTER is guarded by Se_Sustituye_Tabla for its own table.
    ''' </summary>
    Public Sub Version_1123_1124()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.23 a la 11.24
        If Not Se_Sustituye_Tabla("CAS") Then
            ' Sql1 is reused as scratch text; it is rebuilt before each Arregla_Sql call, because
            ' the earlier X-marker UPDATE has already run by this point.
            Sql1 = "ALTER TABLE CAS ADD SIICLVCAS CHAR(3)"
            Sql(Arregla_Sql(Sql1))
        End If
        If Not Se_Sustituye_Tabla("CFC") Then
            Sql1 = "ALTER TABLE CFC ADD SIICLVCFC CHAR(3)"
            Sql(Arregla_Sql(Sql1))
        End If
        If Not Se_Sustituye_Tabla("CFP") Then
            Sql1 = "ALTER TABLE CFP ADD SIICLVCFP CHAR(3)"
            Sql(Arregla_Sql(Sql1))
        End If


        Version8.Views()

        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.21. Creacion de la 11.22"
    ''' <summary>
    ''' Moves 11.21 to 11.22 by adding a 150-character CPOSPOR column to POR. Unlike the 11.22 and
    ''' 11.24 steps, this ALTER runs with no Se_Sustituye_Tabla guard.
    ''' </summary>
    Public Sub Version_1121_1122()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.21 a la 11.22

        'Agrego cposror a Provedores
        Sql1 = "ALTER TABLE POR ADD CPOSPOR VARCHAR(150)"
        Sql(Arregla_Sql(Sql1))

        ' The view rebuild follows the POR change so that the rebuilt views see the new column.
        Version8.Views()

        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.20. Creacion de la 11.21"
    ''' <summary>
    ''' Moves 11.20 to 11.21 by adding a DECIMAL column to POR. Like the 11.18 to 11.19 and 11.19 to
    ''' 11.20 steps, it ends without calling Version8.Views.
    ''' </summary>
    Public Sub Version_1120_1121()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1, "", False, True)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.20 a la 11.21
        Sql1 = "ALTER TABLE POR ADD FRANPESPOR DECIMAL"
        ' The explicit extra arguments match the other Sql calls in this method, including the
        ' X-marker UPDATE and the final UPDATE.
        Sql(Arregla_Sql(Sql1), "", False, True)

        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'", "", False, True)
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.19. Creacion de la 11.20"
    ''' <summary>
    ''' Moves 11.19 to 11.20 by reshaping ARTTEC, the table created in the 11.18 to 11.19 step. It
    ''' drops the single NUTARTTEC text column and adds fifteen numbered pairs of NTnn and NVnn
    ''' columns, 01 through 15, each VARCHAR(50).
    ''' </summary>
    Public Sub Version_1119_1120()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.19 a la 11.20

        Sql("ALTER TABLE ARTTEC DROP COLUMN NUTARTTEC")
        ' These statements go straight to Sql without Arregla_Sql, unlike most changes in the
        ' other steps. The thirty ADD lines follow the pattern NT then NV for each number, so a
        ' new pair would go after NV15ARTTEC.
        Sql("ALTER TABLE ARTTEC ADD NT01ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV01ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT02ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV02ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT03ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV03ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT04ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV04ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT05ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV05ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT06ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV06ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT07ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV07ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT08ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV08ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT09ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV09ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT10ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV10ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT11ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV11ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT12ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV12ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT13ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV13ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT14ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV14ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NT15ARTTEC VARCHAR(50)")
        Sql("ALTER TABLE ARTTEC ADD NV15ARTTEC VARCHAR(50)")

        MiVersion = Nueva2
        ' Only after all thirty-one ARTTEC changes have been issued is the version stored without
        ' the X prefix.
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.18. Creacion de la 11.19"
    ''' <summary>
    ''' Moves 11.18 to 11.19 by creating the ARTTEC table. The table is keyed by a 15-character
    ''' CODARTTEC declared NOT NULL, and every other column is TEXT.
    ''' </summary>
    Public Sub Version_1118_1119()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.18 a la 11.19

        Sql1 = "CREATE TABLE ARTTEC(" & _
               "CODARTTEC VARCHAR(15) NOT NULL," & _
               "DESARTTEC TEXT," & _
               "INGARTTEC TEXT," & _
               "ALEARTTEC TEXT," & _
               "NUTARTTEC TEXT," & _
               "AFQARTTEC TEXT," & _
               "AORARTTEC TEXT," & _
               "AMBARTTEC TEXT," & _
               "ACOARTTEC TEXT," & _
               "ALMARTTEC TEXT," & _
               "PUBARTTEC TEXT," & _
               "PROARTTEC TEXT," & _
               "ENVARTTEC TEXT," & _
               "DEUARTTEC TEXT," & _
               "ORIARTTEC TEXT," & _
               "CALARTTEC TEXT" & _
               ")"
        ' Only the CREATE TABLE statement passes through Arregla_Sql; the key statements below are
        ' each written for one engine and go to Sql unchanged.
        Sql(Arregla_Sql(Sql1))
        ' The table must exist before the key can be added. SqlServer selects a clustered primary
        ' key constraint named I_ARTTEC on the PRIMARY filegroup; otherwise a unique index with
        ' the same name is created. In both cases CODARTTEC becomes unique.
        If SqlServer Then
            Sql("ALTER TABLE ARTTEC WITH NOCHECK ADD CONSTRAINT [I_ARTTEC] PRIMARY KEY CLUSTERED (CODARTTEC) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX I_ARTTEC ON ARTTEC(CODARTTEC)")
        End If

        ' No Version8.Views call happens in this step, so the new table is stored under the new
        ' version without a view rebuild.
        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.17. Creacion de la 11.18"
    ''' <summary>
    ''' Moves 11.17 to 11.18 by adding RSISDRR to DRR and a DATE column to each of DRC and DRP. None
    ''' of these three ALTERs is guarded by Se_Sustituye_Tabla.
    ''' </summary>
    Public Sub Version_1117_1118()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.17 a la 11.18

        'Agregamos el campo RSIS a la tabla DRR para incluir 
        'el RSI en el momento de las facturas para sacarlo en el reporte. 

        Sql(Arregla_Sql("ALTER TABLE DRR ADD RSISDRR VARCHAR(20)"))
        'FECHA
        'PARA DRC
        Sql1 = "ALTER TABLE DRC ADD FEEDRC DATE"
        Sql(Arregla_Sql(Sql1))
        'PARA DRP
        Sql1 = "ALTER TABLE DRP ADD FEEDRP DATE"
        Sql(Arregla_Sql(Sql1))

        ' The views are rebuilt after all three tables have their new columns.
        Version8.Views()

        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

#Region "Version 11.16. Creacion de la 11.17"
    ''' <summary>
    ''' Moves 11.16 to 11.17 by adding a WEBMAR column to MAR and two one-character columns,
    ''' REGSNPRO and ETIQQRPRO, to PRO, all unguarded.
    ''' </summary>
    Public Sub Version_1116_1117()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.16 a la 11.17

        'Tabla de Marcas
        Sql1 = "ALTER TABLE MAR ADD WEBMAR VARCHAR(50)"
        Sql(Arregla_Sql(Sql1))
        'Modificación en la tabla de artículos
        Sql1 = "ALTER TABLE PRO ADD REGSNPRO CHAR(1)"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE PRO ADD ETIQQRPRO CHAR(1)"
        Sql(Arregla_Sql(Sql1))

        ' The rebuild runs after both the MAR change and the PRO changes.
        Version8.Views()

        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()


    End Sub
#End Region

#Region "Version 11.15. Creacion de la 11.16"
    ''' <summary>
    ''' Moves 11.15 to 11.16 by adding integer columns OP2, OP3 and OP4 to each of CRC, CPC, CAC and
    ''' CFC, twelve ALTERs in all. They are grouped by suffix rather than by table, so each table
    ''' gains OP2 before any table gains OP3.
    ''' </summary>
    Public Sub Version_1115_1116()
        Dim Nueva2 As String
        Dim Vieja2 As Integer
        Dim Sql1 As String

        Vieja2 = CInt(Val(Mid(MiVersion, 3, 4)) + 1)
        Nueva2 = Mid(MiVersion, 1, 2) & Format(Vieja2, "0000")
        Sql1 = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(Sql1)
        Depura("Actualizando versión " & MiVersion & " a " & Nueva2 & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & Nueva2 & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            'On Error Resume Next
        End If

        'Aqui van las sentencias de actualizacion de la 11.15 a la 11.16
        'Nuevos campos
        Sql1 = "ALTER TABLE CRC ADD OP2CRC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CPC ADD OP2CPC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CAC ADD OP2CAC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CFC ADD OP2CFC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CRC ADD OP3CRC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CPC ADD OP3CPC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CAC ADD OP3CAC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CFC ADD OP3CFC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CRC ADD OP4CRC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CPC ADD OP4CPC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CAC ADD OP4CAC INTEGER"
        Sql(Arregla_Sql(Sql1))
        Sql1 = "ALTER TABLE CFC ADD OP4CFC INTEGER"
        Sql(Arregla_Sql(Sql1))

        ' The views are rebuilt once, after all twelve columns exist, rather than after each
        ' table.
        Version8.Views()

        ' This last assignment and the UPDATE below are what move the chain from 11.16 to the
        ' 11.16 to 11.17 step.
        MiVersion = Nueva2
        Sql("UPDATE VERSION SET VER = '" & Nueva2 & "'")
        Abriendo.Text = "Nueva versión " & Nueva2 & " actualizada"
        Application.DoEvents()

    End Sub
#End Region

End Class
