' Upgrades the database behind the start-up form by one version step, adding columns, seeding
' reference tables and creating the tables that later code reads. The procedure first writes a
' provisional marker into VERSION, then sends a fixed sequence of SQL statements through Sql, and
' only at the end stores the new number in both VERSION and MiVersion. Table definitions and ALTER
' statements pass through Arregla_Sql before reaching Sql, while index, INSERT, UPDATE and DELETE
' statements are sent unchanged. Progress is reported through the Abriendo label and Depura, and
' the wait cursor is shown while the statements run.
Imports System.Deployment.Application
Imports System.Management
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports Meltavia.Comun_Publico

Partial Public Class FR_INICIO
    Inherits Form


    ''' <summary>
    ''' Runs one version step in a fixed order: compute the target number from MiVersion, mark
    ''' VERSION as in progress, apply the schema and data changes, then record the new number.
    ''' MiVersion is read at the start and overwritten at the end, so the log line and the label
    ''' both show the old and new numbers. Any caller that checks VERSION afterwards sees either the
    ''' marked old number or the new one, depending on whether the last statements were reached.
    ''' </summary>
    Sub Version_146_147()
        Dim VV As String
        Dim VAR_NUM As Integer
        ' Characters 3 to 5 of MiVersion are read as a number and incremented. For example,
        ' "01146" gives Mid = "146", Val = 146 and VAR_NUM = 147. Val returns 0 for text that does
        ' not start with digits, so a malformed version gives 1.
        VAR_NUM = Val(Mid(MiVersion, 3, 3)) + 1
        ' Keeps the first two characters and pads the counter to three digits, so "01146" becomes
        ' "01" & "147" = "01147". A counter of 999 becomes 1000, and Format "000" then yields four
        ' digits, making VV one character longer than MiVersion.
        VV = Mid(MiVersion, 1, 2) & Format(VAR_NUM, "000")
        Dim txt, txt2 As String
        ' Prefixes the current version with X before any change is made. The unprefixed number is
        ' written only at the end of the procedure, so if execution stops part way, VERSION still
        ' holds the X form.
        txt = "UPDATE VERSION SET VER = 'X" & MiVersion & "'"
        Sql(txt, "", False, True)
        ' Logs the old and new numbers together with Datos_Catalogo_Usuario(), so the log shows
        ' which catalogue and user ran this step.
        Depura("Actualizando versión " & MiVersion & " a " & VV & " " & Datos_Catalogo_Usuario(), False)
        Abriendo.Text = "(" & Glo_Catalogo & ") Actualizando versión " & MiVersion & " a " & VV & ". Espere..."
        ' Sets the wait cursor and lets the message loop repaint the Abriendo label before the
        ' long run of statements, which otherwise would not be redrawn until the procedure
        ' returns.
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()
        ' Only when Iniciando7 is true does a run-time error in the following statements move
        ' execution to the next statement. When the flag is false, an error leaves the procedure,
        ' and the final version update is not reached.
        If Iniciando7 Then On Error Resume Next

        ' Adds two new columns to CLI: a one-character field and a decimal. Existing CLI rows keep
        ' their data.
        txt2 = "ALTER TABLE CLI ADD PRICLI CHAR(1)"
        Sql(Arregla_Sql(txt2), "", False, True)
        txt2 = "ALTER TABLE CLI ADD PABBCO DECIMAL"
        Sql(Arregla_Sql(txt2), "", False, True)

        ' Drops CLR before recreating it, so any rows already in CLR are discarded and replaced by
        ' the fixed list below.
        txt2 = "DROP TABLE CLR"
        Sql(Arregla_Sql(txt2), "", False, True)
        ' CODCLR is four characters wide, while the seeded codes use two, so the stored codes are
        ' the two digits padded by the column type. PROCLR is not set by the INSERTs and stays
        ' empty until the UPDATE at the end of the seeding.
        txt2 = "CREATE TABLE CLR ( CODCLR CHAR(4),  NOMCLR CHAR(35),  ABRCLR CHAR(5),  PROCLR CHAR(1)) "
        Sql(Arregla_Sql(txt2), "", False, True)
        ' The unique index covers CODCLR only. Two colours may therefore share an abbreviation
        ' (for example 'MA' appears more than once), but a repeated code would be rejected.
        txt = "CREATE UNIQUE INDEX [I_CLR] ON [CLR]([CODCLR])"
        Sql(txt, "", False, True)

        ' Codes 01 to 10 are single colour names, each with a one- or two-letter abbreviation in
        ' ABRCLR.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('01', 'NEGRO', 'N')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('02', 'MARRON', 'MA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('03', 'BEIGE', 'BE')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('04', 'AZUL', 'A')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('05', 'ROJO', 'R')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('06', 'BLANCO', 'BL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('07', 'VERDE', 'V')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('08', 'GRIS', 'GR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('09', 'LILA', 'LI')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('10', 'AMARILLO', 'AM')"
        Sql(txt2, "", False, True)

        ' From here, each block of ten codes pairs one leading colour with the others in a fixed
        ' order (NEGRO, MARRON, BEIG, AZUL, ROJO, BLANCO, VERDE, GRIS, LILA). The last code of
        ' each block, such as 20 or 30, starts the pairing for the next colour or holds a
        ' stand-alone name.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('11', 'NEGRO NEGRO', 'NN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('12', 'NEGRO MARRON', 'NM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('13', 'NEGRO BEIG', 'NB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('14', 'NEGRO AZUL', 'NA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('15', 'NEGRO ROJO', 'NR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('16', 'NEGRO BLANCO', 'NB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('17', 'NEGRO VERDE', 'NV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('18', 'NEGRO GRIS', 'NG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('19', 'NEGRO LILA', 'NL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('20', 'MANDARINA', 'MA')"
        Sql(txt2, "", False, True)

        ' The MARRON block follows the same order of second colours as the NEGRO block, so the
        ' unit digit of the code matches the position of the second colour in the list.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('21', 'MARRON NEGRO', 'MN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('22', 'MARRON MARRON', 'MM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('23', 'MARRON BEIG', 'MB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('24', 'MARRON AZUL', 'MA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('25', 'MARRON ROJO', 'MR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('26', 'MARRON BLANCO', 'MB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('27', 'MARRON VERDE', 'MV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('28', 'MARRON GRIS', 'MG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('29', 'MARRON LILA', 'ML')"
        Sql(txt2, "", False, True)

        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('30', 'BEIG AMARILLO', 'BA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('31', 'BEIG NEGRO', 'BN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('32', 'BEIG MARRON', 'BM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('33', 'BEIG BEIG', 'BB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('34', 'BEIG AZUL', 'BA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('35', 'BEIG ROJO', 'BR')"
        Sql(txt2, "", False, True)
        ' This row's abbreviation has three letters. ABRCLR is CHAR(5), so it fits alongside the
        ' two-letter entries.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('36', 'BEIG BLANCO', 'BBN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('37', 'BEIG VERDE', 'BV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('38', 'BEIG GRIS', 'BG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('39', 'BEIG LILA', 'BL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('40', 'AZUL AMARILLO', 'AA')"
        Sql(txt2, "", False, True)

        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('41', 'AZUL NEGRO', 'AN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('42', 'AZUL MARRON', 'AM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('43', 'AZUL BEIG', 'AB')"
        Sql(txt2, "", False, True)
        ' Code 44, where the pattern would give AZUL AZUL, holds a single name instead, with its
        ' own abbreviation.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('44', 'AZULON', 'AZ')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('45', 'AZUL ROJO', 'AR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('46', 'AZUL BLANCO', 'AB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('47', 'AZUL VERDE', 'AV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('48', 'AZUL GRIS', 'AG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('49', 'AZUL LILA', 'AL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('50', 'ROJO AMARILLO', 'RA')"
        Sql(txt2, "", False, True)

        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('51', 'ROJO NEGRO', 'RN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('52', 'ROJO MARRON', 'RM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('53', 'ROJO BEIG', 'RB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('54', 'ROJO AZUL', 'RA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('55', 'ROJO ROJO', 'RR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('56', 'ROJO BLANCO', 'RB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('57', 'ROJO VERDE', 'RV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('58', 'ROJO GRIS', 'RG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('59', 'ROJO LILA', 'RL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('60', 'BLANCO AMARILLO', 'BA')"
        Sql(txt2, "", False, True)

        ' The BLANCO block follows the same column order as the earlier blocks. The ESTAÑO row
        ' further down contains a non-ASCII character, so the database must store accented text in
        ' NOMCLR.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('61', 'BLANCO NEGRO', 'BN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('62', 'BLANCO MARRON', 'BM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('63', 'BLANCO BEIG', 'BB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('64', 'BLANCO AZUL', 'BA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('65', 'BLANCO ROJO', 'BR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('67', 'BLANCO VERDE', 'BV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('68', 'BLANCO GRIS', 'BG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('69', 'BLANCO LILA', 'BL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('70', 'VERDE AMARILLO', 'VA')"
        Sql(txt2, "", False, True)

        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('71', 'VERDE NEGRO', 'VN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('72', 'VERDE MARRON', 'VM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('73', 'VERDE BEIG', 'VB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('74', 'VERDE AZUL', 'VA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('75', 'VERDE ROJO', 'VR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('76', 'VERDE BLANCO', 'VB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('77', 'VERDE VERDE', 'VV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('78', 'VERDE GRIS', 'VG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('79', 'VERDE LILA', 'VL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('80', 'GRIS AMARILLO', 'GA')"
        Sql(txt2, "", False, True)

        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('81', 'GRIS NEGRO', 'GN')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('82', 'GRIS MARRON', 'GM')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('83', 'GRIS BEIG', 'GB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('84', 'GRIS AZUL', 'GA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('85', 'GRIS ROJO', 'GR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('86', 'GRIS BLANCO', 'GB')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('87', 'GRIS VERDE', 'GV')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('88', 'GRIS GRIS', 'GG')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('89', 'GRIS LILA', 'GL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('90', 'LILA AMARILLO', 'LA')"
        Sql(txt2, "", False, True)

        ' Codes 91 to 99 hold stand-alone colour and metal names instead of pairs, ending with
        ' LILA LILA at 99.
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('91', 'ORO', 'OR')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('92', 'COBRE', 'CO')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('93', 'PLATA', 'PL')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('94', 'ESTAÑO', 'ES')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('95', 'ROSA', 'RO')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('96', 'AZUL CELESTE', 'AC')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('97', 'VERDE PASTEL', 'VP')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('98', 'NARANJA', 'NA')"
        Sql(txt2, "", False, True)
        txt2 = "INSERT INTO CLR (CODCLR, NOMCLR, ABRCLR) VALUES ('99', 'LILA LILA', 'LL')"
        Sql(txt2, "", False, True)
        ' Has no WHERE clause, so every row in CLR gets PROCLR = 'S'. Because the table was
        ' dropped and recreated above, that means exactly the rows inserted in this procedure.
        txt2 = "UPDATE CLR SET PROCLR = 'S'"
        Sql(txt2, "", False, True)

        ' Only when Empresa("RIERA") returns False is the TAL table emptied and reseeded.
        ' Otherwise TAL keeps its existing rows unchanged.
        If Not Empresa("RIERA") Then
            ' Removes every row from TAL before the fixed list is inserted, so rows added earlier
            ' by users are lost on this path.
            txt2 = "DELETE FROM TAL"
            Sql(txt2, "", False, True)

            ' Each TAL row holds a code, a name, an abbreviation, thirty size slots T00TAL to
            ' T29TAL, and NUMTAL = 0. This first row uses a blank two-character code and blank
            ' slots to represent "no size".
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('  ', 'SIN TALLA', '  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            ' Row 00 has a single size value '0' in T01TAL. As in every row here, T00TAL is left
            ' blank and real sizes start at T01TAL.
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('00', 'COMPLEMENTOS', '00','  ','0','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            ' Even sizes 38 to 56 fill T01TAL to T10TAL, which gives ten slots, and the
            ' abbreviation records the range as '38-56'.
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('01', 'TALLAS PARES', '38-56','  ','38','40','42','44','46','48','50','52','54','56','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('02', 'CABALLERO T.ESPAÑOLA', '38-47','  ','38','39','40','41','42','43','44','45','46','47','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            ' Half sizes are written with the ½ character, so 6 to 12 in half steps gives 13
            ' values, in T01TAL to T13TAL.
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('03', 'CABALLERO T.INGLESA', '6-12','  ','6','6½','7','7½','8','8½','9','9½','10','10½','11','11½','12','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('04', 'CABALLERO T.CONTINENTAL', '38C-47C','  ','38C','39C','40C','41C','42C','43C','44C','45C','46C','47C','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            ' 34 to 42 in half steps gives 17 values, in T01TAL to T17TAL.
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('05', 'SEÑORA T.ESPAÑOLA', '34-42','  ','34','34½','35','35½','36','36½','37','37½','38','38½','39','39½','40','40½','41','41½','42','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('06', 'SEÑORA T.INGLESA', '3-9','  ','3','3½','4','4½','5','5½','6','6½','7','7½','8','8½','9','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            ' Continental sizes carry a C suffix and run 34C to 42C in whole steps, giving nine
            ' values in T01TAL to T09TAL.
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('07', 'SEÑORA T.CONTINENTAL', '34C-42C','  ','34C','35C','36C','37C','38C','39C','40C','41C','42C','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('08', 'CABALLERO ESPAÑOLA MEDIOS', '38-46','  ','38','38½','39','39½','40','40½','41','41½','42','42½','43','43½','44','44½','45','45½','46','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
            ' The general row fills T01TAL to T20TAL with '01' to '20'. Twenty is the most slots
            ' any seeded TAL row uses, which matches the twenty size columns in the tables created
            ' below.
            txt2 = "INSERT INTO TAL (CODTAL,NOMTAL,ABRTAL,T00TAL,T01TAL,T02TAL,T03TAL,T04TAL,T05TAL,T06TAL,T07TAL,T08TAL,T09TAL,T10TAL,T11TAL,T12TAL,T13TAL,T14TAL,T15TAL,T16TAL,T17TAL,T18TAL,T19TAL,T20TAL,T21TAL,T22TAL,T23TAL,T24TAL,T25TAL,T26TAL,T27TAL,T28TAL,T29TAL,NUMTAL) VALUES ('09', 'TALLAS GENERALES', 'GENERAL','  ','01','02','03','04','05','06','07','08','09','10','11','12','13','14','15','16','17','18','19','20','  ','  ','  ','  ','  ','  ','  ','  ','  ',0)"
            Sql(txt2, "", False, True)
        End If

        ' No DROP precedes this or the following CREATE TABLE statements, so tables that already
        ' exist are not rebuilt here, unlike CLR. CODSER is three characters, the same width as
        ' SERMODE and the series columns below.
        txt2 = "CREATE TABLE SER ( CODSER CHAR(3),  NOMSER CHAR(35))  "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_SER] ON [SER]([CODSER])"
        Sql(txt, "", False, True)

        ' MODE defines a code of up to 15 characters and four decimal price-like fields. C01MODE
        ' to C10MODE are four characters wide, like CODCLR, so each can hold a CLR code. TALMODE
        ' is two characters, like the TAL codes, and T01MODE to T20MODE are one-character flags,
        ' one per size slot.
        txt2 = "CREATE TABLE MODE ( CODMODE CHAR(15),  DESMODE CHAR(65),  PREMODE CHAR(20),  EANMODE CHAR(6),  SERMODE CHAR(3),  PV1MODE DECIMAL,  PV2MODE DECIMAL,  PV3MODE DECIMAL,  PV4MODE DECIMAL,  C01MODE CHAR(4),  C02MODE CHAR(4),  C03MODE CHAR(4),  C04MODE CHAR(4),  C05MODE CHAR(4),  C06MODE CHAR(4),  C07MODE CHAR(4),  C08MODE CHAR(4),  C09MODE CHAR(4),  C10MODE CHAR(4),  TALMODE CHAR(2),  T01MODE CHAR(1),  T02MODE CHAR(1),  T03MODE CHAR(1),  T04MODE CHAR(1),  T05MODE CHAR(1),  T06MODE CHAR(1),  T07MODE CHAR(1),  T08MODE CHAR(1),  T09MODE CHAR(1),  T10MODE CHAR(1),  T11MODE CHAR(1),  T12MODE CHAR(1),  T13MODE CHAR(1),  T14MODE CHAR(1),  T15MODE CHAR(1),  T16MODE CHAR(1),  T17MODE CHAR(1),  T18MODE CHAR(1),  T19MODE CHAR(1),  T20MODE CHAR(1),  FAMMODE INT) "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_MODE] ON [MODE]([CODMODE])"
        Sql(txt, "", False, True)

        ' ARACO has one row per model, colour and integer third key. Each of its seven groups of
        ' counters (E, S, F, O, M, PC, PP) has twenty columns numbered 01 to 20, in step with the
        ' twenty size slots.
        txt2 = "CREATE TABLE ARACO ( MODARACO CHAR(15),  COLARACO CHAR(4),  ALMARACO INT,  E01ARACO INT,  E02ARACO INT,  E03ARACO INT,  E04ARACO INT,  E05ARACO INT,  E06ARACO INT,  E07ARACO INT,  E08ARACO INT,  E09ARACO INT,  E10ARACO INT,  E11ARACO INT,  E12ARACO INT,  E13ARACO INT,  E14ARACO INT,  E15ARACO INT,  E16ARACO INT,  E17ARACO INT,  E18ARACO INT,  E19ARACO INT,  E20ARACO INT,  S01ARACO INT,  S02ARACO INT,  S03ARACO INT,  S04ARACO INT,  S05ARACO INT,  S06ARACO INT,  S07ARACO INT,  S08ARACO INT,  S09ARACO INT,  S10ARACO INT,  S11ARACO INT,  S12ARACO INT,  S13ARACO INT,  S14ARACO INT,  S15ARACO INT,  S16ARACO INT,  S17ARACO INT,  S18ARACO INT,  S19ARACO INT,  S20ARACO INT,  F01ARACO INT,  F02ARACO INT,  F03ARACO INT,  F04ARACO INT,  F05ARACO INT,  F06ARACO INT,  F07ARACO INT,  F08ARACO INT,  F09ARACO INT,  F10ARACO INT,  F11ARACO INT,  F12ARACO INT,  F13ARACO INT,  F14ARACO INT,  F15ARACO INT,  F16ARACO INT,  F17ARACO INT,  F18ARACO INT,  F19ARACO INT,  F20ARACO INT,  O01ARACO INT,  O02ARACO INT,  O03ARACO INT,  O04ARACO INT,  O05ARACO INT,  O06ARACO INT,  O07ARACO INT,  O08ARACO INT,  O09ARACO INT,  O10ARACO INT,  O11ARACO INT,  O12ARACO INT,  O13ARACO INT,  O14ARACO INT,  O15ARACO INT,  O16ARACO INT,  O17ARACO INT,  O18ARACO INT,  O19ARACO INT,  O20ARACO INT,  M01ARACO INT,  M02ARACO INT,  M03ARACO INT,  M04ARACO INT,  M05ARACO INT,  M06ARACO INT,  M07ARACO INT,  M08ARACO INT,  M09ARACO INT,  M10ARACO INT,  M11ARACO INT,  M12ARACO INT,  M13ARACO INT,  M14ARACO INT,  M15ARACO INT,  M16ARACO INT,  M17ARACO INT,  M18ARACO INT,  M19ARACO INT,  M20ARACO INT,  PC01ARACO INT,  PC02ARACO INT,  PC03ARACO INT,  PC04ARACO INT,  PC05ARACO INT,  PC06ARACO INT,  PC07ARACO INT,  PC08ARACO INT,  PC09ARACO INT,  PC10ARACO INT,  PC11ARACO INT,  PC12ARACO INT,  PC13ARACO INT,  PC14ARACO INT,  PC15ARACO INT,  PC16ARACO INT,  PC17ARACO INT,  PC18ARACO INT,  PC19ARACO INT,  PC20ARACO INT,  PP01ARACO INT,  PP02ARACO INT,  PP03ARACO INT,  PP04ARACO INT,  PP05ARACO INT,  PP06ARACO INT,  PP07ARACO INT,  PP08ARACO INT,  PP09ARACO INT,  PP10ARACO INT,  PP11ARACO INT,  PP12ARACO INT,  PP13ARACO INT,  PP14ARACO INT,  PP15ARACO INT,  PP16ARACO INT,  PP17ARACO INT,  PP18ARACO INT,  PP19ARACO INT,  PP20ARACO INT)  "
        Sql(Arregla_Sql(txt2), "", False, True)
        ' The unique key is the combination of model, colour and the integer column, so a model
        ' and colour can appear once for each distinct value of ALMARACO.
        txt = "CREATE UNIQUE INDEX [I_ARACO] ON [ARACO]([MODARACO],[COLARACO],[ALMARACO])"
        Sql(txt, "", False, True)

        ' CDCTC has one row per document, keyed on a three-character type, a one-character type, a
        ' three-character series and a number. VD0 to VD3 and VA0 to VA3 repeat that same
        ' four-part shape, so a row can refer to another CDCTC key. PABCDCTC and PRICDCTC mirror
        ' the two columns added to CLI above.
        txt2 = "CREATE TABLE CDCTC ( DOCCDCTC CHAR(3),  TIPCDCTC CHAR(1),  SERCDCTC CHAR(3),  NUMCDCTC INT,  ESTCDCTC CHAR(1),  FECCDCTC DATE,  FEECDCTC DATE,  FEVCDCTC DATE,  SRECDCTC CHAR(20),  NRECDCTC CHAR(20),  FPACDCTC INT,  AGECDCTC INT,  COMCDCTC DECIMAL,  DCOCDCTC DECIMAL,  DPPCDCTC DECIMAL,  DESCDCTC DECIMAL,  NBUCDCTC INT,  EMPCDCTC CHAR(3),  ENVCDCTC CHAR(2),  FMECDCTC CHAR(35),  TXTCDCTC CHAR(60),  CLICDCTC INT,  DIECDCTC INT,  BA1CDCTC DECIMAL,  BA2CDCTC DECIMAL,  BA3CDCTC DECIMAL,  BA4CDCTC DECIMAL,  BRUCDCTC DECIMAL,  IDCCDCTC DECIMAL,  IDPCDCTC DECIMAL,  IDECDCTC DECIMAL,  BAICDCTC DECIMAL,  IIVCDCTC DECIMAL,  IRECDCTC DECIMAL,  TOTCDCTC DECIMAL,  VD0CDCTC CHAR(3),  VD1CDCTC CHAR(1),  VD2CDCTC CHAR(3),  VD3CDCTC INT,  VA0CDCTC CHAR(3),  VA1CDCTC CHAR(1),  VA2CDCTC CHAR(3),  VA3CDCTC INT,  IVACDCTC CHAR(1),  REQCDCTC CHAR(1),  IV1CDCTC DECIMAL,  RQ1CDCTC DECIMAL,  IV2CDCTC DECIMAL,  RQ2CDCTC DECIMAL,  IV3CDCTC DECIMAL,  RQ3CDCTC DECIMAL,  PABCDCTC DECIMAL,  PRICDCTC CHAR(1),  AVICDCTC MEMO) "
        Sql(Arregla_Sql(txt2), "", False, True)
        ' The four key columns here are the same as the first four of DDCTC's key, so detail rows
        ' are found by the header key plus LINDDCTC.
        txt = "CREATE UNIQUE INDEX [I_CDCTC] ON [CDCTC]([DOCCDCTC],[TIPCDCTC],[SERCDCTC],[NUMCDCTC])"
        Sql(txt, "", False, True)

        ' DDCTC holds the detail lines, each for a model, colour and integer location. It has four
        ' groups of twenty per-size integer counters (C, O, F, S), plus a price and one decimal
        ' field.
        txt2 = "CREATE TABLE DDCTC ( DOCDDCTC CHAR(3),  TIPDDCTC CHAR(1),  SERDDCTC CHAR(3),  NUMDDCTC INT,  LINDDCTC INT,  MODDDCTC CHAR(15),  COLDDCTC CHAR(4),  ALMDDCTC INT,  C01DDCTC INT,  C02DDCTC INT,  C03DDCTC INT,  C04DDCTC INT,  C05DDCTC INT,  C06DDCTC INT,  C07DDCTC INT,  C08DDCTC INT,  C09DDCTC INT,  C10DDCTC INT,  C11DDCTC INT,  C12DDCTC INT,  C13DDCTC INT,  C14DDCTC INT,  C15DDCTC INT,  C16DDCTC INT,  C17DDCTC INT,  C18DDCTC INT,  C19DDCTC INT,  C20DDCTC INT,  PREDDCTC DECIMAL,  DT1DDCTC DECIMAL,  O01DDCTC INT,  O02DDCTC INT,  O03DDCTC INT,  O04DDCTC INT,  O05DDCTC INT,  O06DDCTC INT,  O07DDCTC INT,  O08DDCTC INT,  O09DDCTC INT,  O10DDCTC INT,  O11DDCTC INT,  O12DDCTC INT,  O13DDCTC INT,  O14DDCTC INT,  O15DDCTC INT,  O16DDCTC INT,  O17DDCTC INT,  O18DDCTC INT,  O19DDCTC INT,  O20DDCTC INT,  F01DDCTC INT,  F02DDCTC INT,  F03DDCTC INT,  F04DDCTC INT,  F05DDCTC INT,  F06DDCTC INT,  F07DDCTC INT,  F08DDCTC INT,  F09DDCTC INT,  F10DDCTC INT,  F11DDCTC INT,  F12DDCTC INT,  F13DDCTC INT,  F14DDCTC INT,  F15DDCTC INT,  F16DDCTC INT,  F17DDCTC INT,  F18DDCTC INT,  F19DDCTC INT,  F20DDCTC INT,  S01DDCTC INT,  S02DDCTC INT,  S03DDCTC INT,  S04DDCTC INT,  S05DDCTC INT,  S06DDCTC INT,  S07DDCTC INT,  S08DDCTC INT,  S09DDCTC INT,  S10DDCTC INT,  S11DDCTC INT,  S12DDCTC INT,  S13DDCTC INT,  S14DDCTC INT,  S15DDCTC INT,  S16DDCTC INT,  S17DDCTC INT,  S18DDCTC INT,  S19DDCTC INT,  S20DDCTC INT )"
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_DDCTC] ON [DDCTC]([DOCDDCTC],[TIPDDCTC],[SERDDCTC],[NUMDDCTC],[LINDDCTC])"
        Sql(txt, "", False, True)

        ' CESCO stores one memo per model and colour pair, and the unique index allows only one
        ' row per pair.
        txt2 = "CREATE TABLE CESCO ( MODCESCO CHAR(15),  COLCESCO CHAR(4),  OBSCESCO MEMO ) "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_CESCO] ON [CESCO]([MODCESCO],[COLCESCO])"
        Sql(txt, "", False, True)

        ' DESCO holds numbered lines under a model and colour, each naming another 15-character
        ' code and a four-character colour with a decimal quantity. The key is model, colour and
        ' line number.
        txt2 = "CREATE TABLE DESCO ( MODDESCO CHAR(15),  COLDESCO CHAR(4),  LINDESCO INT,  ARTDESCO CHAR(15),  CLRDESCO CHAR(4),  CANDESCO DECIMAL )  "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_DESCO] ON [DESCO]([MODDESCO],[COLDESCO],[LINDESCO])"
        Sql(txt, "", False, True)

        ' CEN is keyed on NUMCEN alone, and DEN below reuses that number with a line number to
        ' hold its lines.
        txt2 = "CREATE TABLE CEN ( NUMCEN INT,  CLICEN INT,  FECCEN DATE,  EMPCEN CHAR(3),  OBSCEN MEMO ) "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_CEN] ON [CEN]([NUMCEN])"
        Sql(txt, "", False, True)

        txt2 = "CREATE TABLE DEN ( NUMDEN INT,  LINDEN INT,  ARTDEN CHAR(15),  CANDEN DECIMAL )  "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_DEN] ON [DEN]([NUMDEN],[LINDEN])"
        Sql(txt, "", False, True)

        ' CORT is keyed on a series and a number, with two dates and a memo. DORTC below is keyed
        ' on the same two columns plus a line number.
        txt2 = "CREATE TABLE CORT ( SERCORT CHAR(3),  NUMCORT INT,  FEICORT DATE,  FEFCORT DATE,  OBSCORT MEMO ) "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_CORT] ON [CORT]([SERCORT],[NUMCORT])"
        Sql(txt, "", False, True)

        ' Each DORTC line points to a line of another document by type, kind, number and line. Its
        ' twenty O and twenty F per-size columns use the same names as the O and F columns in
        ' DDCTC.
        txt2 = "CREATE TABLE DORTC ( SERDORTC CHAR(3),  NUMDORTC INT,  LINDORTC INT,  DOCPDORTC CHAR(3),  TIPPDORTC CHAR(1),  NUMPDORTC INT,  LINPDORTC INT,  O01DDCTC INT,  O02DDCTC INT,  O03DDCTC INT,  O04DDCTC INT,  O05DDCTC INT,  O06DDCTC INT,  O07DDCTC INT,  O08DDCTC INT,  O09DDCTC INT,  O10DDCTC INT,  O11DDCTC INT,  O12DDCTC INT,  O13DDCTC INT,  O14DDCTC INT,  O15DDCTC INT,  O16DDCTC INT,  O17DDCTC INT,  O18DDCTC INT,  O19DDCTC INT,  O20DDCTC INT,  F01DDCTC INT,  F02DDCTC INT,  F03DDCTC INT,  F04DDCTC INT,  F05DDCTC INT,  F06DDCTC INT,  F07DDCTC INT,  F08DDCTC INT,  F09DDCTC INT,  F10DDCTC INT,  F11DDCTC INT,  F12DDCTC INT,  F13DDCTC INT,  F14DDCTC INT,  F15DDCTC INT,  F16DDCTC INT,  F17DDCTC INT,  F18DDCTC INT,  F19DDCTC INT,  F20DDCTC INT) "
        Sql(Arregla_Sql(txt2), "", False, True)
        txt = "CREATE UNIQUE INDEX [I_DORTC] ON [DORTC]([SERDORTC],[NUMDORTC],[LINDORTC])"
        Sql(txt, "", False, True)

        ' MiVersion is changed only after every statement above has been issued, so any later code
        ' in the same session reads the new number.
        MiVersion = VV
        ' Overwrites the X-prefixed marker written at the start with the plain new number, for
        ' example '01147'. This line is the only place in the procedure that clears the
        ' in-progress marker.
        txt = "UPDATE VERSION SET VER = '" & VV & "'"
        Sql(txt, "", False, True)
        ' Reports completion in the same label used for progress, and the following DoEvents
        ' repaints it. The cursor is not reset to its default here.
        Abriendo.Text = "Nueva versión " & VV & " actualizada"
        Application.DoEvents()
    End Sub

End Class
