' Upgrades the database schema one release at a time, in three steps that each run the same way. A
' step derives the next version string from the shared MiVersion and writes the old version with
' an 'X' prefix into VERSION as an in-progress marker. It then adds columns, and finally stores
' the new version both in VERSION and in MiVersion. Because each step reads MiVersion as the
' previous one left it, running them in the order 592→593, 593→594, 594→595 chains the upgrades.
' When Iniciando7 is set, the column changes are skipped but the version still advances.
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports Meltavia.Comun_Publico
Imports System.Math

Imports Microsoft.Win32
Imports System.Management
Imports Meltavia.vb6
Imports System.Security.Permissions
Imports CrystalDecisions.CrystalReports.Engine
Imports Meltavia.CrystalReportsNetSamples.Common
Imports SelectPdf

Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves the schema from 594 to 595. It adds country-code columns to CLA, cost and margin
    ''' columns to CRC, several date and integer columns, and four HCLI columns.
    ''' </summary>
    Sub Version_594_595()
        Dim NuevaVersion As String
        Dim MiEntero As Integer
        On Error GoTo Etiqueta
        ' Characters 3 to 5 of MiVersion hold the numeric part, and the first two characters are
        ' kept unchanged. For example "AB594" gives MiEntero 595 and NuevaVersion "AB595". "AB009"
        ' becomes "AB010" because of the "000" padding. A non-numeric middle makes Val return 0,
        ' so the result ends in "001".
        MiEntero = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(MiEntero, "000")
        ' The 'X' prefix marks the upgrade as started. It is replaced by the clean version only
        ' when the step reaches the final UPDATE.
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' Lets the form repaint so the status label and wait cursor appear before the long run of
        ' statements.
        Application.DoEvents()
        ' ************************************************************ ,
        If Iniciando7 Then GoTo Saltar
        ' On SQL Server each column is added NOT NULL with a DEFAULT, so existing rows receive the
        ' default value. The other branch adds nullable columns and back-fills only the two CLA
        ' columns. PROMODE, TOTCOSCRC and MARGENCRC stay null on existing rows there.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CPAICLA CHAR(2) NOT NULL DEFAULT ''"))
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CPAFCLA CHAR(2) NOT NULL DEFAULT 'ZZ'"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PROMODE INTEGER NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE CRC ADD TOTCOSCRC DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE CRC ADD MARGENCRC DECIMAL NOT NULL DEFAULT 0"))
        Else
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CPAICLA CHAR(2)"))
            Sql(Arregla_Sql("ALTER TABLE CLA ADD CPAFCLA CHAR(2)"))
            Sql("UPDATE CLA SET CPAICLA = '', CPAFCLA = 'ZZ'")
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PROMODE INTEGER"))
            Sql(Arregla_Sql("ALTER TABLE CRC ADD TOTCOSCRC DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE CRC ADD MARGENCRC DECIMAL"))
        End If
        ' These columns are added the same way on both engines: nullable and without a default.
        Sql(Arregla_Sql("ALTER TABLE MODE ADD SUBMODE VARCHAR(10)"))
        Sql(Arregla_Sql("ALTER TABLE MODE ADD SPEMODE CHAR(1)"))
        Sql(Arregla_Sql("ALTER TABLE DPC ADD FEEDPC DATE"))
        Sql(Arregla_Sql("ALTER TABLE DPP ADD FEEDPP DATE"))
        Sql(Arregla_Sql("ALTER TABLE CPC ADD FECREACPC DATE"))
        Sql(Arregla_Sql("ALTER TABLE CPC ADD FEEPRECPC DATE"))
        Sql(Arregla_Sql("ALTER TABLE CPP ADD FEEPRECPP DATE"))
        Sql(Arregla_Sql("ALTER TABLE ART ADD DPVESTART INTEGER"))
        Sql(Arregla_Sql("ALTER TABLE ART ADD DPCESTART INTEGER"))
        ' Same engine split as above. Outside SQL Server the four HCLI columns are not
        ' back-filled, so existing rows hold null.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD DOCHCLI CHAR(3) NOT NULL DEFAULT ''"))
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD TIPHCLI CHAR(1) NOT NULL DEFAULT ''"))
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD NUMHCLI INT NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD PROHCLI INT NOT NULL DEFAULT 0"))
        Else
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD DOCHCLI CHAR(3)"))
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD TIPHCLI CHAR(1)"))
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD NUMHCLI INT"))
            Sql(Arregla_Sql("ALTER TABLE HCLI ADD PROHCLI INT"))
        End If
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CYCCODCLI VARCHAR(10)"))
' Jump target when Iniciando7 is set, so the version number still advances without any schema
' change.
Saltar:
        ' *****************************
        MiVersion = NuevaVersion
        ' MiVersion was updated just before this, so a following step computes its target from the
        ' new value rather than the old one.
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
        ' Leaves before the handler so a successful run shows no message.
        Exit Sub
Etiqueta:
        ' The error is reported but not raised again, so the caller carries on. If the failure
        ' happened after the marker was written, VERSION keeps the 'X' prefix. MiVersion keeps its
        ' old value unless the failure came after the in-memory assignment.
        MsgBox("Actualizar 594-595" & vbCrLf & ERR.Source & "-" & ERR.Number & vbCrLf & ERR.Description)
    End Sub

    ''' <summary>
    ''' Moves the schema from 593 to 594. It adds twenty decimal price columns to MODE and
    ''' twenty-nine text columns to TAL, copies the old TAL columns into the new ones, and removes
    ''' TAL rows with an empty code.
    ''' </summary>
    Sub Version_593_594()
        Dim NuevaVersion As String
        Dim MiEntero As Integer
        On Error GoTo Etiqueta
        MiEntero = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(MiEntero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' ************************************************************ ,
        If Iniciando7 Then GoTo Saltar
        ' The twenty columns PV2T01MODE to PV2T20MODE default to 0 on SQL Server. Elsewhere they
        ' are left null on existing rows.
        If SqlServer Then
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T01MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T02MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T03MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T04MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T05MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T06MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T07MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T08MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T09MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T10MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T11MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T12MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T13MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T14MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T15MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T16MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T17MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T18MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T19MODE DECIMAL NOT NULL DEFAULT 0"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T20MODE DECIMAL NOT NULL DEFAULT 0"))
        Else
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T01MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T02MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T03MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T04MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T05MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T06MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T07MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T08MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T09MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T10MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T11MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T12MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T13MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T14MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T15MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T16MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T17MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T18MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T19MODE DECIMAL"))
            Sql(Arregla_Sql("ALTER TABLE MODE ADD PV2T20MODE DECIMAL"))
        End If
        ' The NT columns are VARCHAR(20) and are added the same way on both engines. Twenty-nine
        ' are created, but only NT01 to NT20 receive copied values below, so NT21 to NT29 start as
        ' null.
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT01TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT02TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT03TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT04TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT05TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT06TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT07TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT08TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT09TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT10TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT11TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT12TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT13TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT14TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT15TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT16TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT17TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT18TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT19TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT20TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT21TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT22TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT23TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT24TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT25TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT26TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT27TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT28TAL VARCHAR(20)"))
        Sql(Arregla_Sql("ALTER TABLE TAL ADD NT29TAL VARCHAR(20)"))
        ' Copies each Tnn column into its NTnn counterpart in a single statement over all rows. It
        ' must run after every ADD above, since it references the new columns.
        Sql("UPDATE TAL SET NT01TAL = T01TAL, NT02TAL = T02TAL, NT03TAL = T03TAL, NT04TAL = T04TAL, NT05TAL = T05TAL, NT06TAL = T06TAL, NT07TAL = T07TAL, NT08TAL = T08TAL, NT09TAL = T09TAL, NT10TAL = T10TAL, " &
            "NT11TAL = T11TAL, NT12TAL = T12TAL, NT13TAL = T13TAL, NT14TAL = T14TAL, NT15TAL = T15TAL, NT16TAL = T16TAL, NT17TAL = T17TAL, NT18TAL = T18TAL, NT19TAL = T19TAL, NT20TAL = T20TAL")
        ' Only rows whose CODTAL equals the empty string are removed. Rows with a NULL CODTAL do
        ' not match the equality test and remain.
        Sql("DELETE FROM TAL WHERE CODTAL = ''")
Saltar:
        ' ************************************************************
        MiVersion = NuevaVersion
        ' Replaces the 'X' marker with the new version, as in the other steps.
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
        Exit Sub
Etiqueta:
        ' Same reporting as the other handlers: the error is shown and swallowed, leaving the
        ' marker in place if it was already written.
        MsgBox("Actualizar 593-594" & vbCrLf & ERR.Source & "-" & ERR.Number & vbCrLf & ERR.Description)
    End Sub

    ''' <summary>
    ''' Moves the schema from 592 to 593 by adding one nullable CHAR(2) column, CLAOPECC, to OPECC.
    ''' No engine-specific branch or back-fill is used.
    ''' </summary>
    Sub Version_592_593()
        Dim NuevaVersion As String
        Dim MiEntero As Integer
        On Error GoTo Etiqueta
        MiEntero = Val(Mid(MiVersion, 3, 3)) + 1
        NuevaVersion = Mid(MiVersion, 1, 2) & Format(MiEntero, "000")
        Sql("UPDATE VERSION SET VER = 'X" & MiVersion & "'")
        Depura("Actualizando versión " & MiVersion & " a " & NuevaVersion & " " & Datos_Catalogo_Usuario)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & NuevaVersion & ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' ************************************************************ ,
        If Iniciando7 Then GoTo Saltar
        ' The only schema change in this step. Existing rows get null in the new column on any
        ' engine.
        Sql(Arregla_Sql("ALTER TABLE OPECC ADD CLAOPECC CHAR(2)"))
Saltar:
        ' *****************************
        MiVersion = NuevaVersion
        ' Writing the clean version here ends the step. The next step, 593→594, reads the
        ' MiVersion value set just above.
        Sql("UPDATE VERSION SET VER = '" & NuevaVersion & "'")
        Abriendo.Text = "Nueva versión " & NuevaVersion & " actualizada"
        Application.DoEvents()
        Exit Sub
Etiqueta:
        ' Reports the failure without raising it again. VERSION may be left with the 'X' prefix
        ' from the start of the step.
        MsgBox("Actualizar 592-593" & vbCrLf & ERR.Source & "-" & ERR.Number & vbCrLf & ERR.Description)
    End Sub

End Class
