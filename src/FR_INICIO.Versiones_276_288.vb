' Each Version_ method moves the database forward by one version step and records the result in
' the VERSION table. All of them follow the same sequence. They derive the next number from the
' shared MiVersion and overwrite VERSION with an X-prefixed copy of the current version. Then they
' log through Depura, show progress in Abriendo, and apply that step's schema or data changes.
' Finally they write the new number to both VERSION and MiVersion. Each method computes its target
' from MiVersion rather than from its own name, so they must run one after another in ascending
' order for the stored number to match the method name.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports Meltavia.Comun
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Meltavia.Funciones_Contabilidad
Imports CrystalDecisions.Shared
Imports SigPlusNET
Imports WinSCP
Imports System.Net.WebRequestMethods
Imports Newtonsoft.Json
Imports System.ServiceProcess
Imports Meltavia.Modelos347
Imports Microsoft.Graph
Imports Meltavia.Modelo_identificacion.FR_Modelo_Identificacion
Imports Meltavia.FR_CLIENTES
Imports Meltavia.FR_PROVEEDORES
Imports SelectPdf


Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds lot tracking to ARA and DMO, makes the lot part of ARA's key, adds more ARA columns,
    ''' and then seeds ARA rows from ARL. The schema changes must come before the seeding loop,
    ''' because that loop writes LOTARA, CADARA and CA2ARA and relies on the three-column key.
    ''' </summary>
    Sub Version_287_288()
        Dim MiNew As String
        Dim MiNum As Integer

        ' Reads the three characters after a two-character prefix as the number and keeps the
        ' prefix. For example, "AB287" gives "287", then 288, then MiNew "AB288". The "000" format
        ' pads to three digits, so "AB099" becomes "AB100". At 999 the result is "AB1000", which
        ' is one character longer.
        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        ' Until the final statement runs, VERSION holds the old version with an X in front. A run
        ' that stops partway therefore leaves that marker in place instead of either version
        ' number.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and the wait cursor before the long statements
        ' below block the UI thread.
        Application.DoEvents()

        ' When Iniciando7 is set, a failing statement, such as adding a column that already
        ' exists, is skipped and execution continues. Otherwise the error leaves the method before
        ' the final VERSION update.
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' This message box is modal, so on SQL Server the upgrade waits here until the user
            ' dismisses it.
            MsgBox("*** AVISO *** Esta actualización conlleva la ampliación de muchos campos de la base de datos" & vbCr & "Espere a que termine y no la interrumpa en ningún caso. Puede tardar bastante tiempo")
        End If

        If SqlServer Then
            ' NOT NULL together with DEFAULT '' lets the column be added to a table that already
            ' has rows, giving each existing row an empty lot.
            Sql("ALTER TABLE ARA ADD LOTARA VARCHAR(20) NOT NULL DEFAULT ''", "", False)
            ' The old key is dropped and recreated over ARTARA, ALMARA and LOTARA. The same ARTARA
            ' and ALMARA pair can now appear in several ARA rows, one per lot.
            Sql("ALTER TABLE ARA DROP CONSTRAINT I_ARA")
            Sql("ALTER TABLE [ARA] WITH NOCHECK ADD CONSTRAINT [I_ARA] PRIMARY KEY CLUSTERED ([ARTARA],[ALMARA],[LOTARA]) ON [PRIMARY]", "", False)
            Sql("ALTER TABLE DMO ADD LOTDMO VARCHAR(20) NOT NULL DEFAULT ''")
        Else
            ' This branch has no default, so the UPDATE that follows gives existing rows an empty
            ' lot. The unique index on ARA is then rebuilt to include LOTARA.
            Sql("ALTER TABLE ARA ADD LOTARA CHAR(20) NOT NULL", "", False)
            Sql("UPDATE ARA SET LOTARA = ''")
            Sql("DROP INDEX [I_ARA] ON [ARA]")
            Sql("CREATE UNIQUE INDEX [I_ARA] ON [ARA]([ARTARA],[ALMARA],[LOTARA])", "", False)
            Sql("ALTER TABLE DMO ADD LOTDMO CHAR(20) NOT NULL", "", False)
            Sql("UPDATE DMO SET LOTDMO = ''")
        End If
        ' These columns are added on both engines, after the branch. The loop below fills CADARA
        ' and CA2ARA.
        Sql("ALTER TABLE ARA ADD GRUARA CHAR(10)", "", False)
        Sql("ALTER TABLE ARA ADD CADARA DATETIME")
        Sql("ALTER TABLE ARA ADD HUMARA DECIMAL", "", False)
        Sql("ALTER TABLE ARA ADD TEMARA DECIMAL")
        Sql("ALTER TABLE ARA ADD TE1ARA VARCHAR(35)", "", False)
        Sql("ALTER TABLE ARA ADD OB1ARA VARCHAR(65)")
        Sql("ALTER TABLE ARA ADD OB2ARA VARCHAR(65)", "", False)
        Sql("ALTER TABLE ARA ADD UPCARA DECIMAL")
        Sql("ALTER TABLE ARA ADD CA2ARA DECIMAL", "", False)


        Dim Ds As DataSet
        ' Selects ARL rows that have a lot or a nonzero ENTARL or SALARL. Rows with an empty lot
        ' and both values at zero are not copied.
        Ds = Datos.Sel("SELECT * FROM ARL WHERE LOTARL > '' OR ENTARL<>0 OR SALARL<>0 ")
        For Each rw As DataRow In Ds.Tables(0).Rows
            ' The existence check uses the same three values as the new ARA key. A combination
            ' that is already present is skipped instead of causing a duplicate-key insert, and
            ' rerunning the step adds no duplicates. Every new row takes its ALMARA from
            ' Par("WAL").
            If Not datos.Existe_Ara(rw("ARTARL"), Par("WAL"), rw("LOTARL")) Then
                Dim Rwa As DataRow
                Rwa = New_row("ARA")
                Rwa("ARTARA") = rw("ARTARL")
                Rwa("ALMARA") = Par("WAL")
                Rwa("LOTARA") = rw("LOTARL")
                Rwa("INIARA") = rw("INIARL")
                Rwa("CADARA") = rw("CADARL")
                Rwa("CA2ARA") = rw("CA2ARL")
                Version7.QuitarNulos(Rwa)
                Graba("ARA", Rwa, "A")
            End If

        Next


        ' MiVersion is updated here so that the next method in the sequence derives its number
        ' from this step's result.
        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Creates table PRA keyed on CODPRA. The key is built per engine: a clustered primary key
    ''' constraint on SQL Server, and a unique index otherwise.
    ''' </summary>
    Sub Version_286_287()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        ' Only this statement goes through Arregla_Sql. The key statements below are already
        ' chosen by the SqlServer branch.
        Sql(Arregla_Sql("CREATE TABLE PRA (CODPRA int NOT NULL ,ARIPRA varchar (15) ,ARFPRA varchar (15) ,FAIPRA int NULL ,FAFPRA int NULL ,PRIPRA int NULL ,PRFPRA int NULL ,DT1PRA decimal NULL ,DT2PRA decimal NULL ,DT3PRA decimal NULL ,NETPRA decimal NULL ,CAIPRA decimal NULL ,CAFPRA decimal NULL )"))
        If SqlServer Then
            Sql("ALTER TABLE [PRA] WITH NOCHECK ADD CONSTRAINT [I_PRA] PRIMARY KEY CLUSTERED ([CODPRA]) ON [PRIMARY]")
        Else
            Sql("CREATE UNIQUE INDEX [I_PRA] ON [PRA]([CODPRA])")
        End If

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Makes no schema or data change and only advances the stored version by one.
    ''' </summary>
    Sub Version_285_286()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next


        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Inserts the BCO row with code COM only when no such row exists, so running the step twice
    ''' still leaves a single row. It then adds CODENVART to ART, which does not depend on the BCO
    ''' insert.
    ''' </summary>
    Sub Version_284_285()
        Dim Ds As DataSet
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Ds = datos.Sel("SELECT * FROM BCO WHERE CODBCO = 'COM'")
        If Ds.Tables(0).Rows.Count = 0 Then
            Dim Rw As DataRow
            Rw = New_row("BCO")
            Rw("CODBCO") = "COM"
            Rw("NOMBCO") = "COMPENSACIÓN TICKETS TPV"
            Rw("SUFBCO") = "000"
            Version7.QuitarNulos(Rw)
            Graba("BCO", Rw)
        End If

        Sql(Arregla_Sql("ALTER TABLE ART ADD CODENVART VARCHAR(15)"))

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Changes ANOINM in INM to DECIMAL. If existing values cannot convert, the statement fails,
    ''' and unless Iniciando7 is set that failure stops the step.
    ''' </summary>
    Sub Version_283_284()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE INM ALTER COLUMN ANOINM DECIMAL"))

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds a one-character FACSCAC column to CAC. No default is given here, and no rows are filled
    ''' afterwards.
    ''' </summary>
    Sub Version_282_283()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CAC ADD FACSCAC CHAR(1)"))

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds ESTDMO and ESTCMO and fills every existing row, with 'X' in DMO and 'A' in CMO. The
    ''' UPDATEs have no WHERE clause, so they also overwrite any values already present if the
    ''' columns survived from an earlier partial run.
    ''' </summary>
    Sub Version_281_282()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE DMO ADD ESTDMO CHAR(1)"))
        Sql("UPDATE DMO SET ESTDMO = 'X'")
        Sql(Arregla_Sql("ALTER TABLE CMO ADD ESTCMO CHAR(1)"))
        Sql("UPDATE CMO SET ESTCMO = 'A'")

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'")
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sets DIRETI in ETI to VARCHAR(50). Values that do not fit make the statement fail under the
    ''' same Iniciando7 rule as the other steps.
    ''' </summary>
    Sub Version_280_281()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE ETI ALTER COLUMN DIRETI VARCHAR(50)"))

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Inserts the BCO row with code VAL only when it is absent, using the same account string for
    ''' CUEBCO and EFEBCO. An existing VAL row is left unchanged.
    ''' </summary>
    Sub Version_279_280()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Dim Ds As DataSet
        Ds = datos.Sel("SELECT * FROM BCO WHERE CODBCO = 'VAL'")
        If Ds.Tables(0).Rows.Count = 0 Then
            Dim Rw As DataRow
            Rw = New_row("BCO")
            Rw("CODBCO") = "VAL"
            Rw("NOMBCO") = "VALES TPV"
            Rw("CUEBCO") = "5700000002"
            Rw("EFEBCO") = "5700000002"
            Rw("SUFBCO") = "000"
            Version7.QuitarNulos(Rw)
            Graba("BCO", Rw)
        End If

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'")
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' This step and the two below it only advance the stored version number, with no schema or
    ''' data change.
    ''' </summary>
    Sub Version_278_279()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_277_278()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Like the other steps, this one reads the number from MiVersion. The 276 in its name holds
    ''' only if MiVersion contains that number when it is called.
    ''' </summary>
    Sub Version_276_277()
        Dim MiNew As String
        Dim MiNum As Integer

        MiNum = Val(Mid(MiVersion, 3, 3)) + 1
        MiNew = Mid(MiVersion, 1, 2) & Format(MiNum, "000")

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & MiNew & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & MiNew & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        MiVersion = MiNew
        Sql("UPDATE VERSION SET VER = '" & MiNew & "'", "", False)
        Abriendo.Text = "Nueva versión " & MiNew & " actualizada"
        Application.DoEvents()
    End Sub

End Class
