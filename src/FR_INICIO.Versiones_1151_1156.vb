' Upgrades the database schema one version step at a time: each Version_ method moves the stored
' number from MiVersion to the next one and adds columns to existing tables. Every step follows
' the same sequence. It derives the next number, stamps the VERSION table with an "X"-prefixed
' copy of the current number, shows progress on the Abriendo label, runs its ALTER TABLE
' statements through Arregla_Sql and Sql, and then stores the new number in both MiVersion and
' VERSION. Each step derives its target from MiVersion rather than from its own name, so going
' from 1151 to 1156 means running the steps in ascending order, or columns get added under the
' wrong number.
Imports Microsoft.VisualBasic.FileSystem
Imports System.Math
Imports Meltavia.Datos
Imports Meltavia.Comun_Publico
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Sub Version_1155_1156()
        Dim NewVer As String
        Dim Nuevo As Integer
        ' Characters 3 to 6 of MiVersion hold the numeric part; for MiVersion "011155", Mid gives
        ' "1155", Val gives 1155 and Nuevo becomes 1156. If those characters are not numeric, Val
        ' returns 0 and Nuevo is 1.
        Nuevo = Val(Mid(MiVersion, 3, 4)) + 1
        ' The first two characters are kept and the number is zero-padded to four digits, so
        ' "011155" becomes "011156" and a numeric part of 99 becomes "0100".
        NewVer = Mid(MiVersion, 1, 2) + Format(Nuevo, "0000")
        ' The VERSION row is marked with an X before any schema change, so if the step stops
        ' partway the stored value matches neither the old nor the new number.
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        ' DoEvents lets the label text and the wait cursor paint before the run of ALTER
        ' statements keeps the UI thread busy.
        Application.DoEvents()
        ' On Error Resume Next is enabled only when Iniciando7 is set, and once executed it stays
        ' in force for the rest of the procedure; a failing ALTER, such as one adding a column
        ' that already exists, is then skipped. When Iniciando7 is false, an error raised by a
        ' statement leaves the method and VERSION keeps the X-marked value.
        If Iniciando7 Then
            On Error Resume Next
        End If
        ' Plain DECIMAL takes the database's default precision and scale, unlike the DECIMAL(19,6)
        ' columns added in Version_1152_1153.
        Sql(Arregla_Sql("ALTER TABLE DCO ADD POREJEDCO DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD IMP2POR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR1DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR1HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR1IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR2DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR2HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR2IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR3DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR3HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR3IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR4DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR4HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR4IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR5DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR5HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR5IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR6DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR6HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR6IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR7DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR7HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR7IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR8DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR8HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR8IPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR9DPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR9HPOR DECIMAL"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE POR ADD LTR9IPOR DECIMAL"), "", False, True)
        ' MiVersion is updated before the final write so that a following Version_ call computes
        ' its target from this new number.
        MiVersion = NewVer
        ' Replaces the X-marked value with the new number; this is the last database change of the
        ' step.
        Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Adds a one-character column to each of DIP and COND, then calls Version8.Views.
    ''' </summary>
    Sub Version_1154_1155()
        Dim NewVer As String
        Dim Nuevo As Integer
        Nuevo = Val(Mid(MiVersion, 3, 4)) + 1
        NewVer = Mid(MiVersion, 1, 2) + Format(Nuevo, "0000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE DIP ADD ESTDIP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE COND ADD ESTCOND CHAR(1)"), "", False, True)
        ' Version8.Views runs after the ALTERs, so it sees DIP and COND with their new columns.
        Version8.Views()
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Single-column step: adds ULTUSU, a text column of up to 100 characters, to USU.
    ''' </summary>
    Sub Version_1153_1154()
        Dim NewVer As String
        Dim Nuevo As Integer
        Nuevo = Val(Mid(MiVersion, 3, 4)) + 1
        NewVer = Mid(MiVersion, 1, 2) + Format(Nuevo, "0000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE USU ADD ULTUSU VARCHAR(100)"), "", False, True)
        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Adds three DECIMAL(19,6) columns to each of nine tables and a CHAR(1) column to each of
    ''' eight others. It also adds a column to ART, but only under a condition.
    ''' </summary>
    Sub Version_1152_1153()
        Dim NewVer As String
        Dim Nuevo As Integer
        Nuevo = Val(Mid(MiVersion, 3, 4)) + 1
        NewVer = Mid(MiVersion, 1, 2) + Format(Nuevo, "0000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then
            On Error Resume Next
        End If
        'Estructura de las tablas
        Sql(Arregla_Sql("ALTER TABLE CRC ADD IV5CRC DECIMAL(19,6)"), "", False, True)
        ' Each table receives IV5, RQ5 and BA5 followed by the table name; for example, CRC gets
        ' IV5CRC, RQ5CRC and BA5CRC.
        Sql(Arregla_Sql("ALTER TABLE CRC ADD RQ5CRC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRC ADD BA5CRC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD IV5CPC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD RQ5CPC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPC ADD BA5CPC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD IV5CAC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD RQ5CAC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD BA5CAC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD IV5CFC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD RQ5CFC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFC ADD BA5CFC DECIMAL(19,6)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE CRP ADD IV5CRP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRP ADD RQ5CRP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CRP ADD BA5CRP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPP ADD IV5CPP DECIMAL(19,6)"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE CPP ADD RQ5CPP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPP ADD BA5CPP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAP ADD IV5CAP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAP ADD RQ5CAP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAP ADD BA5CAP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFP ADD IV5CFP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFP ADD RQ5CFP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFP ADD BA5CFP DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUCDC ADD IV5FAUCDC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUCDC ADD RQ5FAUCDC DECIMAL(19,6)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE FAUCDC ADD BA5FAUCDC DECIMAL(19,6)"), "", False, True)

        ' One CHAR(1) column per table, named IVA plus the table name, on the eight D tables that
        ' share their last two letters with the C tables above (DRC with CRC, DPP with CPP).
        Sql(Arregla_Sql("ALTER TABLE DRC ADD IVADRC CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPC ADD IVADPC CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DAC ADD IVADAC CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DFC ADD IVADFC CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DRP ADD IVADRP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DPP ADD IVADPP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DAP ADD IVADAP CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DFP ADD IVADFP CHAR(1)"), "", False, True)

        ' ART gets IVACOMART only when Se_Sustituye_Tabla("ART") returns False; otherwise this
        ' step leaves ART unaltered.
        If Se_Sustituye_Tabla("ART") = False Then
            Sql(Arregla_Sql("ALTER TABLE ART ADD IVACOMART CHAR(1)"), "", False, True)
        End If

        MiVersion = NewVer
        Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Adds two INTEGER columns to CAC and then calls Version8.Views, in the same order as
    ''' Version_1154_1155.
    ''' </summary>
    Sub Version_1151_1152()
        Dim NewVer As String
        Dim Nuevo As Integer
        Nuevo = Val(Mid(MiVersion, 3, 4)) + 1
        NewVer = Mid(MiVersion, 1, 2) + Format(Nuevo, "0000")
        Sql("UPDATE VERSION SET VER = 'X" + MiVersion + "'", "", False, True)
        Depura("Actualizando versión " + MiVersion + " a " + NewVer + " " + Datos_Catalogo_Usuario, False)
        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NewVer + ". Espere..."
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        If Iniciando7 Then
            On Error Resume Next
        End If
        Sql(Arregla_Sql("ALTER TABLE CAC ADD CARNCAC INTEGER"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CAC ADD CAROCAC INTEGER"), "", False, True)
        ' Called after both columns exist on CAC, so it runs against the altered table.
        Version8.Views()
        MiVersion = NewVer
        ' Same closing order as the other steps: MiVersion first, then VERSION, then the label.
        Sql("UPDATE VERSION SET VER = '" + NewVer + "'", "", False, True)
        Abriendo.Text = "Nueva versión " + NewVer + " actualizada"
        Application.DoEvents()
        Exit Sub
    End Sub

End Class
