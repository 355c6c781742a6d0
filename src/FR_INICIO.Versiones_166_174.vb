' Brings the database schema forward one version number at a time, with one Sub per step from 166
' to 174, and every Sub follows the same sequence. Each step reads the current version string from
' MiVersion and computes the next number. It writes an X-prefixed marker into the VERSION table,
' shows progress in the Abriendo label, and runs its ALTER and UPDATE statements through Sql,
' mostly wrapped in Arregla_Sql. It then stores the new version in both MiVersion and the VERSION
' table. Because the target comes from MiVersion and not from the Sub's name, each call advances
' exactly one number from whatever MiVersion holds at that moment.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    '    =======================================
    '    Modulo para controlar Actualizaciones
    '
    Sub Version_173_174()
        ' Adds CPECLI and CPEPRO and rebuilds MEDART and eight CFA columns, keeping the MEDART
        ' data.
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        ' With MiVersion = "01173", Mid(3,3) gives "173" and Val makes it 173, so mNumero is 174.
        ' The first two characters "01" are kept and Format pads to three digits, giving NVe =
        ' "01174". The number is read only from characters 3 to 5.
        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        ' The VERSION row gets an X marker before any schema change and is overwritten with the
        ' plain new number only at the end. If the step stops part way, the stored value keeps the
        ' X prefix.
        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        ' Logs the from and to versions followed by the text returned by Datos_Catalogo_Usuario.
        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        ' The wait cursor is set and pending window messages are processed so the label text above
        ' is painted before the blocking SQL calls begin.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        ' With Iniciando7 true, a failing statement below is skipped and execution carries on,
        ' including the final version write. With it false, the first error leaves the Sub, so
        ' MiVersion is not advanced and the VERSION row keeps its X marker.
        If Iniciando7 Then On Error Resume Next

        ' MEDART is rebuilt as CHAR(3) without losing data: copy it into the temporary XXXART,
        ' drop and re-add MEDART, copy back, then drop XXXART. Each copy must run before the drop
        ' that follows it, or the values are gone.
        Sql(Arregla_Sql("ALTER TABLE ART ADD XXXART CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("UPDATE ART SET XXXART = MEDART"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART DROP COLUMN MEDART"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART ADD MEDART CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("UPDATE ART SET MEDART = XXXART"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ART DROP COLUMN XXXART"), "", False, True)
        ' These columns are only added here, so existing rows receive no value in this step.
        Sql(Arregla_Sql("ALTER TABLE CLI ADD CPECLI CHAR(7)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD CPEPRO CHAR(7)"), "", False, True)

        ' The eight CFA columns are dropped and re-created with fixed types. No copy is taken, so
        ' values they held are not carried over.
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN DO1CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN TI1CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN CD1CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN LI1CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN DO2CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN TI2CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN CD2CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA DROP COLUMN LI2CFA"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD DO1CFA CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD TI1CFA CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD CD1CFA INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD LI1CFA INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD DO2CFA CHAR(3)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD TI2CFA CHAR(1)"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD CD2CFA INT"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CFA ADD LI2CFA INT"), "", False, True)

        ' MiVersion moves to NVe before the row is written, so a later step computes its own
        ' target from this new number.
        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)
        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds BCECLI and rebuilds six columns as CHAR(25) on DIE, CLI, DIP, PRO, ETI and CPO, using
    ''' the same temporary-column copy as MEDART in Version_173_174.
    ''' </summary>
    Sub Version_172_173()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        ' Same numbering as in Version_173_174; for example, 172 becomes 173 with the
        ' two-character prefix kept.
        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE CLI ADD BCECLI CHAR(30)"), "", False, True)
        ' Each block of six statements copies the column into a temporary one, drops and re-adds
        ' it at CHAR(25), copies back, and removes the temporary column.
        Sql(Arregla_Sql("ALTER TABLE DIE ADD XXXDIE CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE DIE SET XXXDIE = PREDIE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE DROP COLUMN PREDIE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE ADD PREDIE CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE DIE SET PREDIE = XXXDIE"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIE DROP COLUMN XXXDIE"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE CLI ADD XXXCLI CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CLI SET XXXCLI = PROCLI"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI DROP COLUMN PROCLI"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI ADD PROCLI CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CLI SET PROCLI = XXXCLI"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CLI DROP COLUMN XXXCLI"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE DIP ADD XXXDIP CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE DIP SET XXXDIP = PREDIP"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIP DROP COLUMN PREDIP"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIP ADD PREDIP CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE DIP SET PREDIP = XXXDIP"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE DIP DROP COLUMN XXXDIP"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE PRO ADD XXXPRO CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE PRO SET XXXPRO = PROPRO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO DROP COLUMN PROPRO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO ADD PROPRO CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE PRO SET PROPRO = XXXPRO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE PRO DROP COLUMN XXXPRO"), "", False, True)

        ' ETI and CPO use four-X temporary names. The UPDATE lines must name the same temporary
        ' column as that block's ADD and DROP, or the copy back fails.
        Sql(Arregla_Sql("ALTER TABLE ETI ADD XXXXETI CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE ETI SET XXXXETI = PROETI"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETI DROP COLUMN PROETI"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETI ADD PROETI CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE ETI SET PROETI = XXXXETI"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE ETI DROP COLUMN XXXXETI"), "", False, True)

        Sql(Arregla_Sql("ALTER TABLE CPO ADD XXXXCPO CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CPO SET XXXXCPO = PROCPO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPO DROP COLUMN PROCPO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPO ADD PROCPO CHAR(25)"), "", False, True)
        Sql(Arregla_Sql("UPDATE CPO SET PROCPO = XXXXCPO"), "", False, True)
        Sql(Arregla_Sql("ALTER TABLE CPO DROP COLUMN XXXXCPO"), "", False, True)

        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)
        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' A single added column on MODE, wrapped in the shared marker, progress and version-write
    ''' steps.
    ''' </summary>
    Sub Version_171_172()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' CSEMODE is added without a value for existing rows, and nothing in this step fills it.
        Sql(Arregla_Sql("ALTER TABLE MODE ADD CSEMODE CHAR(3)"), "", False, True)

        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)

        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' A single added column on CDCTC between the shared opening and closing steps.
    ''' </summary>
    Sub Version_170_171()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' PORCDCTC starts empty on existing rows.
        Sql(Arregla_Sql("ALTER TABLE CDCTC ADD PORCDCTC CHAR(1)"), "", False, True)

        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)

        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' A single added column on DDCTC, using the same version handling as the other steps.
    ''' </summary>
    Sub Version_169_170()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' DESDDCTC is added at CHAR(65), and no existing row is given a value.
        Sql(Arregla_Sql("ALTER TABLE DDCTC ADD DESDDCTC CHAR(65)"), "", False, True)

        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)

        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' A single added column on DHO, using the same version handling as the other steps.
    ''' </summary>
    Sub Version_168_169()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' DESDHO is added at CHAR(65), and no existing row is given a value.
        Sql(Arregla_Sql("ALTER TABLE DHO ADD DESDHO CHAR(65)"), "", False, True)

        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)

        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Adds IVAMODE to MODE and gives every existing row a starting value.
    ''' </summary>
    Sub Version_167_168()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        Sql(Arregla_Sql("ALTER TABLE MODE ADD IVAMODE CHAR(1)"), "", False, True)
        ' Every existing MODE row gets '1'. This statement goes to Sql directly, without
        ' Arregla_Sql. If the ADD above failed under Iniciando7, this update also fails and is
        ' skipped.
        Sql("UPDATE MODE SET IVAMODE = '1'", "", False, True)

        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)

        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' A single added column on FAM, using the same version handling as the other steps.
    ''' </summary>
    Sub Version_166_167()
        Dim NVe As String
        Dim mNumero As Integer
        Dim mCad As String

        mNumero = Val(Mid(MiVersion, 3, 3)) + 1
        NVe = Mid(MiVersion, 1, 2) + Format(mNumero, "000")

        mCad = "UPDATE VERSION SET VER = 'X" + MiVersion + "'" : Sql(mCad, "", False, True)

        Depura("Actualizando versión " + MiVersion + " a " + NVe + " " + Datos_Catalogo_Usuario(), False)

        Abriendo.Text = "(" + Glo_Catalogo + ") Actualizando versión " + MiVersion + " a " + NVe + ". Espere..."

        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        If Iniciando7 Then On Error Resume Next

        ' GRUFAM is added at CHAR(1), and existing rows get no value here.
        Sql(Arregla_Sql("ALTER TABLE FAM ADD GRUFAM CHAR(1)"), "", False, True)

        ' The version write runs even if the ALTER failed while Iniciando7 is set, so the stored
        ' number can advance regardless.
        MiVersion = NVe
        mCad = "UPDATE VERSION SET VER = '" + NVe + "'" : Sql(mCad, "", False, True)

        Abriendo.Text = "Nueva versión " + NVe + " actualizada"
        Application.DoEvents()
    End Sub

End Class
