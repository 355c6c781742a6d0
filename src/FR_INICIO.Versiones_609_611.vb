' Two schema-upgrade steps for the startup form, each moving the stored database version forward
' by one. Each step builds the next version string from MiVersion and writes it to the VERSION
' table with an X in front before any change. It then shows progress on the Abriendo label and
' sends a series of DDL statements through Datos.Sql, choosing SQL Server or non-SQL Server syntax
' by the SqlServer flag. At the end it sets MiVersion and writes the plain new version, so a step
' run after it computes its own target from the updated value.
Imports System.Data.OleDb

Imports MailKit
Imports MailKit.Net.Smtp
Imports MimeKit 'Para emails
Imports SigPlusNET

Imports Microsoft.Graph

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Widens a series of code columns to CHAR(8). Each index, primary key or foreign key that
    ''' covers a column is dropped before the column is altered, and the indexes are then
    ''' re-created. Afterwards a few numeric and flag columns are added, and Crea_Restricciones is
    ''' called.
    ''' </summary>
    Sub Version_610_611()
        Dim Var_n As Integer
        Dim Nueva_Version As String
        Dim Sql As String
        Dim Nom_Tabla As String
        Dim Hay_Tabla As Boolean
        Dim Existen_Imputaciones As Boolean

        ' Characters 3 to 5 of MiVersion are the step number and the first two are kept as they
        ' are. For example, "XY610" gives Val("610") + 1 = 611 and the new value "XY611". Format
        ' "000" keeps three digits, so "XY099" becomes "XY100".
        Var_n = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Var_n, "000")

        'versión 610
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        ' Until the final UPDATE at the end of the method, the stored version keeps this X in
        ' front. If the run stops partway, the table holds the X-marked old number and not a plain
        ' version.
        Datos.Sql(Sql)

        'Actualizamos a la nueva versión
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" + Glo_Catalogo + ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the label and the wait cursor repaint before the long run of DDL statements blocks
        ' the UI thread.
        Application.DoEvents()


        'Variable global que contiene el estado de la base de datos
        If Iniciando7 Then On Error Resume Next

        'Cambiamos la longitud del campo CCOCMED, CCOART, ¿CCODRA?, CCOPRO, CCODFA... con las que no coincide con el maestro
        Sql = "ALTER TABLE OPECC ALTER COLUMN CCOOPECC CHAR(8)"
        Datos.Sql(Sql)

        'Cambiamos la longitud del campo CCOART
        Hay_Tabla = True
        Nom_Tabla = "ART"
        ' When Se_Sustituye_Tabla returns True for ART, the column change is skipped.
        If Se_Sustituye_Tabla(Nom_Tabla) Then Hay_Tabla = False
        If Hay_Tabla Then
            Sql = "ALTER TABLE ART ALTER COLUMN CCOART CHAR(8)"
            Datos.Sql(Sql)
        End If

        Sql = "ALTER TABLE CMED ALTER COLUMN CCOCMED CHAR(8) NOT NULL"
        Datos.Sql(Sql)

        'quitamos la restricción (relación)
        If SqlServer Then
            Sql = "ALTER TABLE [DCOMES] DROP CONSTRAINT [I_DCOMES]"
        Else
            Sql = "DROP INDEX [I_DCOMES] ON [DCOMES]"
        End If
        Datos.Sql(Sql)

        Sql = "ALTER TABLE DCOMES ALTER COLUMN CCODCOMES CHAR(8) NOT NULL"
        Datos.Sql(Sql)


        If SqlServer Then
            ' On SQL Server the key comes back as a clustered primary key constraint. On the other
            ' backend it comes back as a unique index of the same name.
            Sql = "ALTER TABLE [DCOMES] WITH NOCHECK ADD CONSTRAINT [I_DCOMES] PRIMARY KEY CLUSTERED ([CCODCOMES],[FASDCOMES],[ANODCOMES]) ON [PRIMARY]"
        Else
            Sql = "CREATE UNIQUE INDEX [I_DCOMES] ON [DCOMES]([CCODCOMES],[FASDCOMES],[ANODCOMES])"
        End If

        Datos.Sql(Sql)

        If SqlServer Then
            ' The OBJECT_ID(...,'F') test runs the drop only when the foreign key exists, so a
            ' missing key raises no error even without Resume Next.
            Sql = "IF OBJECT_ID('FK_MAECCO_DCO','F') IS NOT NULL ALTER TABLE MAECCO DROP CONSTRAINT FK_MAECCO_DCO"
            Datos.Sql(Sql)
        End If


        Sql = "ALTER TABLE MAECCO ALTER COLUMN CCOMAECCO CHAR(8) NOT NULL"
        Datos.Sql(Sql)

        If SqlServer Then
            Sql = "IF OBJECT_ID('FK_DASC_CCO','F') IS NOT NULL ALTER TABLE DASC DROP CONSTRAINT FK_DASC_CCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DASC_DCO','F') IS NOT NULL ALTER TABLE DASC DROP CONSTRAINT FK_DASC_DCO"
            Datos.Sql(Sql)
        End If
        Sql = "ALTER TABLE DASC ALTER COLUMN CCODASC CHAR(8) NOT NULL"
        Datos.Sql(Sql)

        If SqlServer Then
            Sql = "IF OBJECT_ID('FK_DVCCO_DCO','F') IS NOT NULL ALTER TABLE DVCCO DROP CONSTRAINT FK_DVCCO_DCO"
            Datos.Sql(Sql)
        End If
        Sql = "ALTER TABLE DVCCO ALTER COLUMN CCODVCCO CHAR(8) NOT NULL"
        Datos.Sql(Sql)

        'Si hay más de 10000 registros en las tablas que usan CCO.CodCco no actualizamos esas tablas

        Existen_Imputaciones = False

        If SqlServer Then

            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DRC"
                ' The check stops after the first table that passes the limit. The late-bound
                ' comparison treats exactly 10000 rows as not over, while 10001 sets the flag.
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DPC"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DAC"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DFC"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DRP"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DPP"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DAP"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If
            If Not Existen_Imputaciones Then
                Sql = "SELECT COUNT(*) FROM DFP"
                If Datos.Sel(Sql).Tables(0).Rows(0)(0) > 10000 Then Existen_Imputaciones = True
            End If

        End If

        If SqlServer Then
            ' I_CCO and I_DCO are dropped because CODCCO and CCODCO are about to change type. On
            ' the non-SQL Server backend only I_DCO is dropped here.
            Sql = "DROP INDEX [CCO].[I_CCO]"
            Datos.Sql(Sql)
            Sql = "DROP INDEX [DCO].[I_DCO]"
            Datos.Sql(Sql)
            ' These three foreign keys were already dropped above. With the existence guard, the
            ' repeat does nothing when they are gone.
            Sql = "IF OBJECT_ID('FK_DVCCO_DCO','F') IS NOT NULL ALTER TABLE DVCCO DROP CONSTRAINT FK_DVCCO_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DASC_DCO','F') IS NOT NULL ALTER TABLE DASC DROP CONSTRAINT FK_DASC_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_MAECCO_DCO','F') IS NOT NULL ALTER TABLE MAECCO DROP CONSTRAINT FK_MAECCO_DCO"
            Datos.Sql(Sql)
        Else
            Sql = "DROP INDEX [I_DCO] ON [DCO]"
            Datos.Sql(Sql)
        End If

        Sql = "ALTER TABLE CCO ALTER COLUMN CODCCO CHAR(8) NOT NULL"
        Datos.Sql(Sql)

        If SqlServer Then
            ' Only the SQL Server branch re-creates I_CCO, matching the branch that dropped it.
            Sql = "CREATE UNIQUE INDEX [I_CCO] ON [CCO]([CODCCO])"
            Datos.Sql(Sql)

            'quitamos las restricciones
            Sql = "IF OBJECT_ID('FK_DRC_DCO','F') IS NOT NULL  ALTER TABLE DRC DROP CONSTRAINT FK_DRC_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DPC_DCO','F') IS NOT NULL  ALTER TABLE DPC DROP CONSTRAINT FK_DPC_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DAC_DCO','F') IS NOT NULL  ALTER TABLE DAC DROP CONSTRAINT FK_DAC_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DFC_DCO','F') IS NOT NULL  ALTER TABLE DFC DROP CONSTRAINT FK_DFC_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DRP_DCO','F') IS NOT NULL  ALTER TABLE DRP DROP CONSTRAINT FK_DRP_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DPP_DCO','F') IS NOT NULL  ALTER TABLE DPP DROP CONSTRAINT FK_DPP_DCO "
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DAP_DCO','F') IS NOT NULL  ALTER TABLE DAP DROP CONSTRAINT FK_DAP_DCO"
            Datos.Sql(Sql)
            Sql = "IF OBJECT_ID('FK_DFP_DCO','F') IS NOT NULL  ALTER TABLE DFP DROP CONSTRAINT FK_DFP_DCO"
            Datos.Sql(Sql)


            Sql = "IF EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DCO_CCOFAS') DROP INDEX DCO.I_DCO_CCOFAS"
            Datos.Sql(Sql)
        End If

        Sql = "ALTER TABLE DCO ALTER COLUMN CCODCO CHAR(8) NOT NULL"
        Datos.Sql(Sql)
        ' I_DCO is re-created on both backends over CCODCO plus LINDCO.
        Sql = "CREATE UNIQUE INDEX [I_DCO] ON [DCO]([CCODCO],[LINDCO])"
        Datos.Sql(Sql)

        ' The eight CCO columns are widened only when none of the counted tables passed 10000
        ' rows.
        If Not Existen_Imputaciones Then
            Sql = "ALTER TABLE DRC ALTER COLUMN CcoDrc CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DPC ALTER COLUMN CcoDpc CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DAC ALTER COLUMN CcoDac CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DFC ALTER COLUMN CcoDfc CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DRP ALTER COLUMN CcoDrp CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DPP ALTER COLUMN CcoDpp CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DAP ALTER COLUMN CcoDap CHAR(8)"
            Datos.Sql(Sql)
            Sql = "ALTER TABLE DFP ALTER COLUMN CcoDfp CHAR(8)"
            Datos.Sql(Sql)
        End If

        Sql = "ALTER TABLE DHO ALTER COLUMN CCODHO CHAR(8)"
        Datos.Sql(Sql)

        Sql = "ALTER TABLE HOPE ALTER COLUMN CCOHOPE CHAR(8)"
        Datos.Sql(Sql)

        If SqlServer Then
            ' I_DCO_CCOFAS is re-created only after CCODCO has its new type. The NOT EXISTS guard
            ' stops a second create on a rerun.
            Sql = "IF NOT EXISTS (SELECT NAME FROM SYSINDEXES WHERE NAME = 'I_DCO_CCOFAS') CREATE UNIQUE INDEX [I_DCO_CCOFAS] ON [DCO]([CCODCO],[FASDCO])"
            Datos.Sql(Sql)
        End If


        'versión 609
        Sql = "ALTER TABLE CAS ADD MODTESCAS CHAR(1)"
        ' Added columns go through Arregla_Sql before they run, while the ALTER COLUMN statements
        ' above are sent unchanged.
        Sql = Arregla_Sql(Sql)

        Datos.Sql(Sql)


        Hay_Tabla = True
        Nom_Tabla = "ARA"
        ' As with ART, the two ARA columns are added only when Se_Sustituye_Tabla returns False
        ' for ARA.
        If Se_Sustituye_Tabla(Nom_Tabla) Then Hay_Tabla = False

        If Hay_Tabla Then
            Sql = "ALTER TABLE ARA ADD PEH1ARA DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
            Sql = "ALTER TABLE ARA ADD PEH2ARA DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
        End If


        Sql = "ALTER TABLE CFA ADD HORCFA DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE CMO ADD HORCMO DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE DMO ADD HORDMO DECIMAL"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        ' This call comes after every column change and index rebuild above, so it sees the final
        ' column types.
        Crea_Restricciones()

        'Hemos terminado la actualización a la versión
        MiVersion = Nueva_Version

        ' Replaces the X-marked value with the plain new version, which marks the step as
        ' complete.
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Datos.Sql(Sql)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " " & "actualizada"
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Adds new columns to DES, CLI, DIE, VEI, MAQ and FAM, then records the next version. It uses
    ''' the same marking, progress and error-handling pattern as Version_610_611.
    ''' </summary>
    Sub Version_609_610()
        Dim Var_n As Integer
        Dim Nueva_Version As String
        Dim Sql As String

        Var_n = Val(Mid(MiVersion, 3, 3)) + 1
        Nueva_Version = Mid(MiVersion, 1, 2) & Format(Var_n, "000")

        'versión 610
        Sql = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Datos.Sql(Sql)

        'Actualizamos a la nueva versión
        Depura("Actualizando versión " & MiVersion & " a " & Nueva_Version & " " & Datos_Catalogo_Usuario())

        Abriendo.Text = "(" + Glo_Catalogo + ") " & "Actualizando versión " & MiVersion & " a " & Nueva_Version & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()


        'Variable global que contiene el estado de la base de datos
        If Iniciando7 Then On Error Resume Next

        If SqlServer Then
            ' On SQL Server, NOT NULL DEFAULT 0 fills existing rows with 0. The other backend adds
            ' the column without a default, so existing rows are left empty.
            Sql = "ALTER TABLE DES ADD DCANDES DECIMAL NOT NULL DEFAULT 0"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
        Else
            Sql = "ALTER TABLE DES ADD DCANDES DECIMAL"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
        End If

        Sql = "ALTER TABLE CLI ADD EA3CLI VARCHAR(13)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)
        Sql = "ALTER TABLE CLI ADD EA4CLI VARCHAR(13)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE DIE ADD EA3DIE VARCHAR(13)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)
        Sql = "ALTER TABLE DIE ADD EA4DIE VARCHAR(13)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE VEI ADD SEGVEI MEMO"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE VEI ADD BASVEI VARCHAR(30)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE MAQ ADD MODMAQ VARCHAR(35)"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE MAQ ADD FECMAQ DATE"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE MAQ ADD GARMAQ INTEGER"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        Sql = "ALTER TABLE MAQ ADD FFGMAQ DATE"
        Sql = Arregla_Sql(Sql)
        Datos.Sql(Sql)

        ' In effect, SQL Server gets ISNMAQ, an IMAGE column IMAMAQ and DTECMAQ on MAQ. The other
        ' backend gets ISNMAQ and an OLEOBJECT IMAMAQ, with no DTECMAQ.
        If SqlServer Then
            Sql = "ALTER TABLE MAQ ADD ISNMAQ CHAR(1)"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
            If SqlServer Then
                Sql = "ALTER TABLE MAQ ADD IMAMAQ IMAGE"
                Sql = Arregla_Sql(Sql)
                Datos.Sql(Sql)
            Else
                Sql = "ALTER TABLE MAQ ADD IMAMAQ OLEOBJECT"
                Sql = Arregla_Sql(Sql)
                Datos.Sql(Sql)
            End If
            Sql = "ALTER TABLE MAQ ADD DTECMAQ MEMO"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
        Else
            Sql = "ALTER TABLE MAQ ADD ISNMAQ CHAR(1)"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
            If SqlServer Then
                Sql = "ALTER TABLE MAQ ADD IMAMAQ IMAGE"
                Sql = Arregla_Sql(Sql)
                Datos.Sql(Sql)
            Else
                Sql = "ALTER TABLE MAQ ADD IMAMAQ OLEOBJECT"
                Sql = Arregla_Sql(Sql)
                Datos.Sql(Sql)
            End If
        End If

        ' DTECFAM is added to FAM only on the non-SQL Server backend.
        If Not SqlServer Then
            Sql = "ALTER TABLE FAM ADD DTECFAM MEMO"
            Sql = Arregla_Sql(Sql)
            Datos.Sql(Sql)
        End If

        'Hemos terminado la actualización a la versión
        MiVersion = Nueva_Version

        ' The version is written only after all the column additions, so the X marker stays in
        ' place if the run stops earlier.
        Sql = "UPDATE VERSION SET VER = '" & Nueva_Version & "'"
        Datos.Sql(Sql)

        Abriendo.Text = "Nueva versión " & Nueva_Version & " " & "actualizada"
        Application.DoEvents()

    End Sub

End Class
