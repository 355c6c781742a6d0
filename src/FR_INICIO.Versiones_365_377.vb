' Upgrades the database one version step at a time, where each Version_ sub moves the stored
' version from the number in its name to the next one. Every step follows the same pattern: it
' derives the next version string from MiVersion, writes an X-prefixed copy of the current version
' into VERSION, logs and shows progress, runs its SQL through Sql, then stores the new version in
' both MiVersion and VERSION. Most steps send one DDL text when SqlServer is true and another
' otherwise. No step checks that MiVersion matches the version in its name.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Security.Cryptography
Imports System.Windows.Forms.ListView
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions

Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine.Field
Imports System.Drawing.Text
Imports System.Security.Policy
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports System.Windows.Input
Imports Meltavia.Datos
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports System.Net.Mail



Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Net.NetworkInformation
Imports ms_excel = Microsoft.Office.Interop.Excel
Imports System.Net.WebRequestMethods
Imports System.DirectoryServices.ActiveDirectory
Imports Gma.QrCodeNet.Encoding
Imports WinSCP
Imports Meltavia.Version8
Imports Meltavia.WhatsApp
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.ReportingServices
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports CrystalDecisions.Windows.Forms
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports SelectPdf
Imports System.Globalization.CultureInfo
Imports System.Management
Imports Meltavia.Introdat

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

#Region "A"

    ''' <summary>
    ''' Apart from the shared version bookkeeping, this step's only change is setting TARART to 'S'
    ''' on ART rows, and it does so only for installations that Empresa does not match.
    ''' </summary>
    Sub Version_376_377()


        Dim xVersion As String
        ' With Option Strict Off, the three-character slice is converted to a number before 1 is
        ' added, so "376" yields 377. A non-numeric slice raises a conversion error here, before
        ' any SQL runs and before errors can be skipped.
        xVersion = Mid(MiVersion, 3, 3) + 1
        ' Keeps the first two characters and zero-pads the incremented number to three digits. For
        ' a current version of "10376" the result is "10377", and "10099" becomes "10100".
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")


        ' The X prefix marks the database as mid-upgrade. It stays in VERSION until the closing
        ' UPDATE of this sub runs, so a step that stops partway leaves the marker behind.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' DoEvents lets the form repaint the label and the wait cursor before the SQL below
        ' occupies the UI thread.
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next

        ' Once the On Error line above has run with Iniciando7 true, any error from here on is
        ' skipped and execution continues with the next statement. The same applies to the closing
        ' updates.
        If Not (Empresa("MELRILIX") Or Empresa("CELDA") Or Empresa("BRASADEX")) Then
            Sql("UPDATE ART SET TARART = 'S'")

        End If

        ' MiVersion is advanced before the VERSION row is written. The next step in the chain
        ' reads MiVersion, so it starts from the number this step has just produced.
        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        ' The label shows the completed version. The wait cursor set earlier is not reset in this
        ' sub.
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_375_376()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")


        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' Both branches are empty, so this step changes no schema or data. It only advances
        ' MiVersion and the VERSION row.
        Select Case SqlServer
            Case True

            Case False

        End Select

        ' As in every step, this runs even if the body did nothing, so the version number moves
        ' forward by one regardless.
        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_374_375()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server both new BCO columns carry DEFAULT 0. The other engine receives the same
        ' columns without a default clause.
        If SqlServer Then
            xSql = "ALTER TABLE BCO ADD PDEVBCO DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(xSql))

            ' Each column is added in its own statement. When errors are skipped, an
            ' already-present PDEVBCO therefore does not stop MDEVBCO from being added.
            xSql = "ALTER TABLE BCO ADD MDEVBCO DECIMAL DEFAULT 0"
            Sql(Arregla_Sql(xSql))

        Else

            xSql = "ALTER TABLE BCO ADD PDEVBCO DECIMAL"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE BCO ADD MDEVBCO DECIMAL"
            Sql(Arregla_Sql(xSql))
        End If

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_373_374()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' DTCLART defaults to 'S' only on SQL Server. Elsewhere the column is added without a
        ' default value.
        If SqlServer Then
            xSql = "ALTER TABLE ART ADD DTCLART CHAR(1) DEFAULT 'S'"
            Sql(Arregla_Sql(xSql))

        Else
            xSql = "ALTER TABLE ART ADD DTCLART CHAR(1)"
            Sql(Arregla_Sql(xSql))
        End If

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_372_373()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")


        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next

        ' This step's whole change is delegated to Comprobaciones_V8. An error propagating out of
        ' it is skipped under the same Iniciando7 rule, and the version still advances.
        Comprobaciones_V8()

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_371_372()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Dim i As Integer

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' Issues fifty separate ALTER statements, one per numbered column. When i is 7, for
        ' example, the SQL Server text reads "ALTER TABLE HINM ADD ACUHINM_7 DECIMAL NOT NULL
        ' DEFAULT 0".
        For i = 1 To 50
            If SqlServer Then
                xSql = "ALTER TABLE HINM ADD ACUHINM_" & i & " DECIMAL NOT NULL DEFAULT 0"
                ' Because every column has its own statement, one failing column does not block
                ' the rest of the series when errors are being skipped.
                Sql(Arregla_Sql(xSql))
            Else

                ' The non-SQL Server text keeps NOT NULL but has no DEFAULT clause, unlike the
                ' branch above.
                xSql = "ALTER TABLE HINM ADD ACUHINM_" & i & " DECIMAL NOT NULL"
                Sql(Arregla_Sql(xSql))
            End If
        Next

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_370_371()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' This adds the single unnumbered ACUHINM column. It is distinct from the ACUHINM_1 to
        ' ACUHINM_50 series added by the 371 to 372 step.
        If SqlServer Then
            xSql = "ALTER TABLE HINM ADD ACUHINM DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(xSql))
        Else
            ' On the other engine ACUHINM is added with neither NOT NULL nor a default.
            xSql = "ALTER TABLE HINM ADD ACUHINM DECIMAL "
            Sql(Arregla_Sql(xSql))
        End If

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub

    Sub Version_369_370()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server, RCODHINM starts as an empty string and RLINHINM as 0 on existing HINM
        ' rows. Both are declared NOT NULL.
        If SqlServer Then
            xSql = "ALTER TABLE HINM ADD RCODHINM CHAR(10) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(xSql))
            xSql = "ALTER TABLE HINM ADD RLINHINM INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(xSql))
        Else
            ' The non-SQL Server statements add both columns with no NOT NULL and no default
            ' clause.
            xSql = "ALTER TABLE HINM ADD RCODHINM CHAR(10) "
            Sql(Arregla_Sql(xSql))
            xSql = "ALTER TABLE HINM ADD RLINHINM INTEGER "
            Sql(Arregla_Sql(xSql))
        End If

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_368_369()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' ESPALM defaults to 'N' on SQL Server. The other engine gets the bare CHAR(1) column.
        If SqlServer Then
            xSql = "ALTER TABLE ALM ADD ESPALM CHAR(1) NOT NULL DEFAULT 'N'"
            Sql(Arregla_Sql(xSql))
        Else
            xSql = "ALTER TABLE ALM ADD ESPALM CHAR(1)"
            Sql(Arregla_Sql(xSql))
        End If

        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_367_368()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' Adds two price columns and two margin columns. On SQL Server the prices default to 0 and
        ' the margins default to 999.99.
        If SqlServer Then

            xSql = "ALTER TABLE ART ADD PV5ART DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE ART ADD PV6ART DECIMAL NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE ART ADD MG5ART DECIMAL NOT NULL DEFAULT 999.99"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE ART ADD MG6ART DECIMAL NOT NULL DEFAULT 999.99"
            Sql(Arregla_Sql(xSql))

        Else
            ' The other engine receives the same four columns as plain DECIMAL with no defaults.
            xSql = "ALTER TABLE ART ADD PV5ART DECIMAL"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE ART ADD PV6ART DECIMAL"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE ART ADD MG5ART DECIMAL"
            Sql(Arregla_Sql(xSql))

            xSql = "ALTER TABLE ART ADD MG6ART DECIMAL"
            Sql(Arregla_Sql(xSql))
        End If
        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_366_367()


        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' On SQL Server, TIPHINM defaults to an empty string and ASIHINM defaults to 0, both NOT
        ' NULL.
        If SqlServer Then
            xSql = "ALTER TABLE HINM ADD TIPHINM CHAR(1) NOT NULL DEFAULT ''"
            Sql(Arregla_Sql(xSql))
            xSql = "ALTER TABLE HINM ADD ASIHINM INTEGER NOT NULL DEFAULT 0"
            Sql(Arregla_Sql(xSql))
        Else
            ' Elsewhere both HINM columns are added without constraints or defaults.
            xSql = "ALTER TABLE HINM ADD TIPHINM CHAR(1)"
            Sql(Arregla_Sql(xSql))
            xSql = "ALTER TABLE HINM ADD ASIHINM INTEGER"
            Sql(Arregla_Sql(xSql))
        End If
        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub
    Sub Version_365_366()

        Dim xVersion As String
        xVersion = Mid(MiVersion, 3, 3) + 1
        xVersion = Mid(MiVersion, 1, 2) & Format(Val(xVersion), "000")

        Dim xSql As String

        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")

        Depura("Actualizando versión " & MiVersion & " a " & xVersion & " " & Datos_Catalogo_Usuario())
        Abriendo.Text = "(" & Glo_Catalogo & ") " & "Actualizando versión " & MiVersion & " a " & xVersion & ". Espere..."
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Application.DoEvents()

        'COMIENZO DEL SCRIPT DE ACTUALIZACION     
        If Iniciando7 Then On Error Resume Next
        ' Only SQL Server gets the function. On the other engine this step changes nothing but the
        ' stored version.
        If SqlServer Then
            Dim xFuncion As String
            xFuncion = "FN_INM_VALOR"
            ' Dropping any existing scalar function (SYSOBJECTS type FN) with this name first lets
            ' the CREATE below succeed when the step runs again.
            Sql("IF EXISTS (SELECT NAME FROM SYSOBJECTS WHERE NAME = '" & xFuncion & "' AND TYPE = 'FN') DROP FUNCTION " & xFuncion)
            ' FN_INM_VALOR sums COSINM over INM rows for @COD dated in or before year @ANO, then
            ' adds the sum of IMPHINM over HINM rows for that code up to the same year, using 0
            ' when there are none. For example, a cost of 1000 dated 2020 with HINM amounts of 200
            ' in 2021 and -50 in 2023 returns 1200 for 2022 and 1150 for 2023.
            Sql("CREATE FUNCTION " & xFuncion & " (@COD VARCHAR(15), @ANO INTEGER)" &
                " RETURNS DECIMAL(16,2) " &
                " AS " &
                "  BEGIN " &
                "  DECLARE @VALOR DECIMAL(16,2), @VARIACIONES DECIMAL(16,2) " &
                "SET @VALOR = 0 " &
                "SELECT @VALOR = @VALOR + COSINM FROM INM WHERE CODINM = @COD AND YEAR(FECINM) <= @ANO " &
                "SELECT @VARIACIONES = ISNULL(SUM(IMPHINM),0) FROM HINM WHERE CODHINM = @COD AND YEAR(FECHINM) <= @ANO " &
                "SET @VALOR = @VALOR + @VARIACIONES " &
                "RETURN @VALOR " &
                "END ")

        End If
        ' With errors being skipped, this runs even if the CREATE failed, so the version advances
        ' whether or not the function exists.
        MiVersion = xVersion
        Sql("UPDATE VERSION SET VER = '" & xVersion & "'")
        Abriendo.Text = "Nueva versión " & xVersion & " actualizada"
        Application.DoEvents()
    End Sub

#End Region
End Class
