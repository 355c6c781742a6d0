Option Strict Off
Option Explicit On

Imports System.Net
Imports System.IO

''' <summary>
''' Publishes program builds and configuration to remote FTP servers and installs them locally,
''' keeping the CONFIGCLI configuration tables in step with a master copy. Most transfers share one
''' WinINet session held in the module fields. Abre_Internet opens hOpen, ConectaFtp opens
''' hConnection and sets bActiveSession, and Desconecta closes the connection, so calls must follow
''' that order. Get_Fic, Put_Fic and ftp_dir change folders through rcd, while ftp_borra and
''' ftp_renombra do it themselves. Envia_Braletro is the sending side and Recibe_Braletro the
''' receiving side; both shell the ARJ archiver. The System.Net and WinSCP helpers open their own
''' requests and ignore the module fields.
''' </summary>
Module FtpBraletro
    ''' <summary>
    ''' True only between a successful InternetConnect in ConectaFtp and the next Desconecta.
    ''' Get_Fic and Put_Fic refuse to transfer while it is False. ConectaFtp returns at once while
    ''' it is True, reusing whatever connection is already open.
    ''' </summary>
    Dim bActiveSession As Boolean
    ''' <summary>
    ''' WinINet session handle from InternetOpen in Abre_Internet; 0 means not opened. With 0,
    ''' ConectaFtp reports success without connecting, so Abre_Internet has to run first. Desconecta
    ''' leaves this handle open, so one session can serve several connections in turn.
    ''' </summary>
    Dim hOpen As Integer
    ''' <summary>
    ''' FTP connection handle from InternetConnect, used by every Ftp* API call in the module and
    ''' reset to 0 by Desconecta.
    ''' </summary>
    Dim hConnection As Integer
    ''' <summary>
    ''' Passed as the flags argument of FtpGetFile and FtpPutFile. Envia_Braletro and
    ''' Recibe_Braletro set it before transferring; until one of them runs it keeps its default of
    ''' 0.
    ''' </summary>
    Dim dwType As Integer
    ''' <summary>
    ''' Names collected by the last ftp_dir call. ftp_dir replaces it with a new Collection each
    ''' time and returns it, so a collection returned earlier is not changed by later listings.
    ''' </summary>
    Dim EnumItemNameBag As New Collection
    ''' <summary>
    ''' File attributes collected by ftp_dir in the same order as EnumItemNameBag; ftp_dir fills it
    ''' but returns only the names.
    ''' </summary>
    Dim EnumItemAttributeBag As New Collection
    ''' <summary>
    ''' With Listados True, uploads the report files that match user-given patterns from the shared
    ''' folder. Otherwise it asks for an update type, pushes the CONFIG tables into CONFIGCLI,
    ''' archives the program with ARJ and uploads the archives to two FTP accounts. IdPanta is
    ''' passed on to Subir_Ficheros_ConfigCLI and Envia_Abe_Braletro.
    ''' </summary>
    Public Sub Envia_Braletro(Listados As Boolean, IdPanta As Short)

        ' One ByRef error flag shared by every Put_Fic below; Put_Fic clears it at the start of
        ' each call, so it only reflects the last upload.
        Dim Fic_Err As Boolean = False

        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim conexionabierta As Boolean


        ' Clears the module session state so the ConectaFtp calls below make a fresh connection
        ' instead of reusing an old one. With hOpen at 0 they depend on the Abre_Internet call
        ' further down.
        bActiveSession = False
        hOpen = 0
        hConnection = 0
        '0 ; obtener ficheros FTP con comando «LIST»
        '1 ; obtener ficheros FTP con comando «NLST»
        '2 ; obtener ficheros FTP con el comando «NLST -al»
        Dim n As Integer

        ' Flags value for the FtpPutFile calls that Put_Fic makes later in this routine.
        dwType = 2
        ' Default upload patterns for the two report folders; the prompts below offer them for
        ' editing, and the prompt text says *. uploads nothing.
        Dim Patron7 As String = "*.RPT"
        Dim Patron10 As String = "*.RDL"

        ' In development mode, outside the report upload, offers to send only the freshly built
        ' executable. Answering Yes runs Envia_Abe_Braletro and skips every configuration,
        ' archiving and FTP step here.
        If Comun_Publico.Glo_Desarrollo = True And Listados = False Then
            Dim Fichero As String = AppDrive & "\PUNTONET\00_FORM11\BIN\X64\RELEASE\CYNONIA.EXE"
            ' DefaultButton2 makes No the default answer, so pressing Enter falls through to the
            ' full process.
            Dim Respuesta As MsgBoxResult = MsgBox("¿Deseas enviar " & Fichero & " " & Comun_Publico.Ultima_Modif(Fichero) & " ?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2)
            If Respuesta = MsgBoxResult.Yes Then
                Envia_Abe_Braletro(IdPanta)
                Exit Sub
            End If
        End If

        Dim ConfigEn As String = ""
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        If Listados Then
            ' InputBox returns an empty string when cancelled, and that empty pattern is passed on
            ' to Subir_Ficheros_ConfigCLI unchanged.
            Patron7 = InputBox("Indica Patrón para BRALETRO-S7" & vbCrLf & vbCrLf & "  *.- no subir nada" & vbCrLf & vbCrLf & "  ART*.RPT sólo artículos", "Patrón BRALETRO-S7", Patron7)
            Patron10 = InputBox("Indica Patrón para BRALETRO-10" & vbCrLf & vbCrLf & "  *.- no subir nada" & vbCrLf & vbCrLf & "  ART*.RDL sólo artículos", "Patrón BRALETRO-10", Patron10)


        Else
            ' Preselects option 3 in the box. A cancelled box gives an empty string, which matches
            ' none of the options, so no table is synced and no archive is uploaded, although the
            ' FTP connection below is still opened and closed.
            ConfigEn = "3"
            ConfigEn = InputBox("ACTUALIZAR" & vbCrLf & vbCrLf & "1:Todo (ConfigCLI, Config.Mdb, EXE)" & vbCrLf & vbCrLf & "2:Sólo ConfigCLI, SIN EXE" & vbCrLf & vbCrLf & "3:ConfigCLI + EXE", "TIPO DE ACTUALIZACIÓN", ConfigEn)
            ' Writes the time of this run into the TXT row U-ACERCADE/MODCONFIG as ' * dd/MM/yyyy
            ' HH:mm * '. @FECHACOMP holds yyyyMMddHHmmssffff, so characters 7-8 are the day, 5-6
            ' the month, 1-4 the year, 9-10 the hour and 11-12 the minutes. It runs for any
            ' answer, including a cancelled box.
            Sql("DECLARE @FECHACOMP AS VARCHAR(20) SET @FECHACOMP = format(getdate(),'yyyyMMddHHmmssffff') " &
                "UPDATE TXT SET DEFTXT = ' * ' + SUBSTRING(@FECHACOMP,7,2) + '/' +  SUBSTRING(@FECHACOMP,5,2) + '/' +  SUBSTRING(@FECHACOMP,1,4) + '  ' + SUBSTRING(@FECHACOMP,9,2) + ':' + SUBSTRING(@FECHACOMP,11,2) + ' * ' " &
                "WHERE FRMTXT = 'U-ACERCADE' AND NOMTXT = 'MODCONFIG'", Config_ConnSql, False, True)

            ' Every valid option starts by copying CONFIG into CONFIGCLI on the server behind
            ' Config_ConnSql.
            If ConfigEn = "1" Or ConfigEn = "2" Or ConfigEn = "3" Then
                ' AME, COL and FIC only gain rows whose key is missing in CONFIGCLI; existing rows
                ' are never updated and extra rows are never removed.
                Sql("INSERT INTO CONFIGCLI.DBO.AME SELECT X.* FROM CONFIG..AME X LEFT OUTER JOIN CONFIGCLI.DBO.AME Y ON X.CODAME = Y.CODAME WHERE Y.CODAME IS NULL", Config_ConnSql, False, True)
                Sql("INSERT INTO CONFIGCLI.DBO.COL SELECT X.* FROM CONFIG..COL X LEFT OUTER JOIN CONFIGCLI.DBO.COL Y ON X.FICCOL = Y.FICCOL AND X.NOMCOL = Y.NOMCOL WHERE Y.FICCOL IS NULL", Config_ConnSql, False, True)
                Sql("INSERT INTO CONFIGCLI.DBO.FIC SELECT X.* FROM CONFIG..FIC X LEFT OUTER JOIN CONFIGCLI.DBO.FIC Y ON X.CODFIC = Y.CODFIC WHERE Y.CODFIC IS NULL", Config_ConnSql, False, True)

                ' FRM follows a three-step pattern reused for each form-related table. It deletes
                ' CONFIGCLI rows whose key no longer exists in CONFIG, inserts new keys, then
                ' updates rows whose UFMFRM differs or equals today's date. Because of the date
                ' test, same-day edits are copied again on each run even when the stamps already
                ' match.
                Sql("DELETE D FROM CONFIGCLI.DBO.FRM D LEFT OUTER JOIN CONFIG.DBO.FRM OK ON D.NOMFRM = OK.NOMFRM WHERE OK.NOMFRM IS NULL", Config_ConnSql, False, True)
                ' New forms marked ESTFRM 'X' are not copied. An existing CONFIGCLI form whose
                ' source is now 'X' is neither deleted nor updated, because the UPDATE below also
                ' excludes 'X'.
                Sql("INSERT INTO CONFIGCLI.DBO.FRM SELECT OK.* FROM CONFIG..FRM OK LEFT OUTER JOIN CONFIGCLI.DBO.FRM D ON D.NOMFRM = OK.NOMFRM WHERE D.NOMFRM IS NULL AND OK.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.FRM SET AACFRM=OK.AACFRM, AAGFRM=OK.AAGFRM, AATFRM=OK.AATFRM, ABRFRM=OK.ABRFRM, ACIFRM=OK.ACIFRM, ACLFRM=OK.ACLFRM, ACVFRM=OK.ACVFRM, ADGFRM=OK.ADGFRM, AFAFRM=OK.AFAFRM, AFBFRM=OK.AFBFRM, AFMFRM=OK.AFMFRM, AIAFRM=OK.AIAFRM, AIBFRM=OK.AIBFRM, AIMFRM=OK.AIMFRM, ATAFRM=OK.ATAFRM, AVIFRM=OK.AVIFRM, CFLFRM=OK.CFLFRM, CFOFRM=OK.CFOFRM, CFSFRM=OK.CFSFRM, CFTFRM=OK.CFTFRM, CLLFRM=OK.CLLFRM, CLSFRM=OK.CLSFRM, CLTFRM=OK.CLTFRM, COFFRM=OK.COFFRM, COLFRM=OK.COLFRM, CONFRM=OK.CONFRM, CORFRM=OK.CORFRM, CSSFRM=OK.CSSFRM, DATFRM=OK.DATFRM, ESTFRM=OK.ESTFRM, FI1FRM=OK.FI1FRM, FI2FRM=OK.FI2FRM, FICFRM=OK.FICFRM, FNOFRM=OK.FNOFRM, FOAFRM=OK.FOAFRM, FOBFRM=OK.FOBFRM, FOCFRM=OK.FOCFRM, FOMFRM=OK.FOMFRM, FSEFRM=OK.FSEFRM, FTAFRM=OK.FTAFRM, FTIFRM=OK.FTIFRM, HTMLFRM=OK.HTMLFRM, IMAFRM=OK.IMAFRM, LISFRM=OK.LISFRM, NSEFRM=OK.NSEFRM, PA1FRM=OK.PA1FRM, PA2FRM=OK.PA2FRM, PASFRM=OK.PASFRM, PLXFRM=OK.PLXFRM, PLYFRM=OK.PLYFRM, POSFRM=OK.POSFRM, POXFRM=OK.POXFRM, POYFRM=OK.POYFRM, PTXFRM=OK.PTXFRM, PTYFRM=OK.PTYFRM, SELFRM=OK.SELFRM, SEUFRM=OK.SEUFRM, T00FRM=OK.T00FRM, T01FRM=OK.T01FRM, T02FRM=OK.T02FRM, T03FRM=OK.T03FRM, T04FRM=OK.T04FRM, T05FRM=OK.T05FRM, T06FRM=OK.T06FRM, T07FRM=OK.T07FRM, T08FRM=OK.T08FRM, T09FRM=OK.T09FRM, T10FRM=OK.T10FRM, T11FRM=OK.T11FRM, T12FRM=OK.T12FRM, T13FRM=OK.T13FRM, T14FRM=OK.T14FRM, T15FRM=OK.T15FRM, T16FRM=OK.T16FRM, T17FRM=OK.T17FRM, T18FRM=OK.T18FRM, T19FRM=OK.T19FRM, T20FRM=OK.T20FRM, TAAFRM=OK.TAAFRM, TABFRM=OK.TABFRM, TALFRM=OK.TALFRM, TAXFRM=OK.TAXFRM, TAYFRM=OK.TAYFRM, TECFRM=OK.TECFRM, TIPFRM=OK.TIPFRM, TITFRM=OK.TITFRM, TLXFRM=OK.TLXFRM, TLYFRM=OK.TLYFRM, TSEFRM=OK.TSEFRM, TTXFRM=OK.TTXFRM, TTYFRM=OK.TTYFRM, UFMFRM=OK.UFMFRM " &
                "FROM CONFIG.DBO.FRM OK INNER JOIN CONFIGCLI.DBO.FRM D ON D.NOMFRM = OK.NOMFRM WHERE (OK.UFMFRM <> D.UFMFRM OR OK.UFMFRM = FORMAT(getdate(), 'yyyyMMdd'))" &
                " AND OK.ESTFRM <> 'X'", Config_ConnSql, False, True)

                ' Child tables key on form plus control name. The inserts join CONFIG..FRM so
                ' controls of 'X' forms are skipped, while the UPDATE that follows copies changed
                ' rows whatever their form's state.
                Sql("DELETE D FROM CONFIGCLI.DBO.BOT D LEFT OUTER JOIN CONFIG.DBO.BOT OK ON D.FRMBOT = OK.FRMBOT AND D.NOMBOT = OK.NOMBOT WHERE OK.FRMBOT IS NULL", Config_ConnSql, False, True)
                Sql("INSERT INTO CONFIGCLI.DBO.BOT SELECT OK.* FROM CONFIG..BOT OK INNER JOIN CONFIG..FRM ON OK.FRMBOT = FRM.NOMFRM LEFT OUTER JOIN CONFIGCLI.DBO.BOT D ON D.FRMBOT = OK.FRMBOT AND D.NOMBOT = OK.NOMBOT WHERE D.FRMBOT IS NULL AND FRM.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.BOT SET AC1BOT=OK.AC1BOT, ACCBOT=OK.ACCBOT, ACTBOT=OK.ACTBOT, APPBOT=OK.APPBOT, BORBOT=OK.BORBOT, CAMBOT=OK.CAMBOT, CARBOT=OK.CARBOT, COFBOT=OK.COFBOT, COLBOT=OK.COLBOT, CSSBOT=OK.CSSBOT, DEFBOT=OK.DEFBOT, DIVBOT=OK.DIVBOT, ENLBOT=OK.ENLBOT, FNOBOT=OK.FNOBOT, FORBOT=OK.FORBOT, FTABOT=OK.FTABOT, FTIBOT=OK.FTIBOT, HTMLBOT=OK.HTMLBOT, IMABOT=OK.IMABOT, MAXBOT=OK.MAXBOT, MODBOT=OK.MODBOT, ORDBOT=OK.ORDBOT, ORTBOT=OK.ORTBOT, PASBOT=OK.PASBOT, POXBOT=OK.POXBOT, POYBOT=OK.POYBOT, TABBOT=OK.TABBOT, TAXBOT=OK.TAXBOT, TAYBOT=OK.TAYBOT, TIPBOT=OK.TIPBOT, TXTBOT=OK.TXTBOT, UFMBOT=OK.UFMBOT, VISBOT=OK.VISBOT " &
                     "FROM CONFIG.DBO.BOT OK INNER JOIN CONFIGCLI.DBO.BOT D ON D.FRMBOT = OK.FRMBOT AND D.NOMBOT = OK.NOMBOT WHERE (OK.UFMBOT <> D.UFMBOT OR OK.UFMBOT = FORMAT(getdate(), 'yyyyMMdd'))", Config_ConnSql, False, True)

                ' Same delete, insert and update sequence for LBL, keyed on FRMLBL and NOMLBL.
                Sql("DELETE D FROM CONFIGCLI.DBO.LBL D LEFT OUTER JOIN CONFIG.DBO.LBL OK ON D.FRMLBL = OK.FRMLBL AND D.NOMLBL = OK.NOMLBL WHERE OK.FRMLBL IS NULL", Config_ConnSql, False, True)
                Sql("INSERT INTO CONFIGCLI.DBO.LBL SELECT OK.* FROM CONFIG..LBL OK INNER JOIN CONFIG..FRM ON OK.FRMLBL = FRM.NOMFRM LEFT OUTER JOIN CONFIGCLI.DBO.LBL D ON D.FRMLBL = OK.FRMLBL AND D.NOMLBL = OK.NOMLBL WHERE D.FRMLBL IS NULL AND FRM.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.LBL SET AJULBL=OK.AJULBL, APPLBL=OK.APPLBL, BORLBL=OK.BORLBL, CALLBL=OK.CALLBL, CARLBL=OK.CARLBL, COFLBL=OK.COFLBL, COLLBL=OK.COLLBL, CSSLBL=OK.CSSLBL, DIVLBL=OK.DIVLBL, ENLLBL=OK.ENLLBL, FNOLBL=OK.FNOLBL, FONLBL=OK.FONLBL, FORLBL=OK.FORLBL, FTALBL=OK.FTALBL, FTILBL=OK.FTILBL, HTMLLBL=OK.HTMLLBL, MAXLBL=OK.MAXLBL, MODLBL=OK.MODLBL, ORDLBL=OK.ORDLBL, POXLBL=OK.POXLBL, POYLBL=OK.POYLBL, TABLBL=OK.TABLBL, TAXLBL=OK.TAXLBL, TAYLBL=OK.TAYLBL, TIPLBL=OK.TIPLBL, TXTLBL=OK.TXTLBL, UFMLBL=OK.UFMLBL, VISLBL=OK.VISLBL " &
                     "FROM CONFIG.DBO.LBL OK INNER JOIN CONFIGCLI.DBO.LBL D ON D.FRMLBL = OK.FRMLBL AND D.NOMLBL = OK.NOMLBL WHERE (OK.UFMLBL <> D.UFMLBL OR OK.UFMLBL = FORMAT(getdate(), 'yyyyMMdd'))", Config_ConnSql, False, True)

                ' Same sequence for LIS, keyed on FRMLIS and NOMLIS.
                Sql("DELETE D FROM CONFIGCLI.DBO.LIS D LEFT OUTER JOIN CONFIG.DBO.LIS OK ON D.FRMLIS = OK.FRMLIS AND D.NOMLIS = OK.NOMLIS WHERE OK.FRMLIS IS NULL", Config_ConnSql, False, True)
                Sql("INSERT INTO CONFIGCLI.DBO.LIS SELECT OK.* FROM CONFIG..LIS OK INNER JOIN CONFIG..FRM ON OK.FRMLIS = FRM.NOMFRM LEFT OUTER JOIN CONFIGCLI.DBO.LIS D ON D.FRMLIS = OK.FRMLIS AND D.NOMLIS = OK.NOMLIS WHERE D.FRMLIS IS NULL AND FRM.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.LIS SET AACLIS=OK.AACLIS, AAGLIS=OK.AAGLIS, AANLIS=OK.AANLIS, ACCLIS=OK.ACCLIS, ACMLIS=OK.ACMLIS, ADOLIS=OK.ADOLIS, ALIASLIS=OK.ALIASLIS, BDALIS=OK.BDALIS, BORLIS=OK.BORLIS, CARLIS=OK.CARLIS, CFTLIS=OK.CFTLIS, CLTLIS=OK.CLTLIS, COFLIS=OK.COFLIS, COLLIS=OK.COLLIS, CONLIS=OK.CONLIS, CORLIS=OK.CORLIS, CSFLIS=OK.CSFLIS, CSLLIS=OK.CSLLIS, FICLIS=OK.FICLIS, FNOLIS=OK.FNOLIS, FOALIS=OK.FOALIS, FSELIS=OK.FSELIS, FTALIS=OK.FTALIS, FTILIS=OK.FTILIS, HTMLLIS=OK.HTMLLIS, INSLIS=OK.INSLIS, NSELIS=OK.NSELIS, ORDLIS=OK.ORDLIS, ORTLIS=OK.ORTLIS, PA1LIS=OK.PA1LIS, PA2LIS=OK.PA2LIS, POXLIS=OK.POXLIS, POYLIS=OK.POYLIS, SELLIS=OK.SELLIS, TABLIS=OK.TABLIS, TAXLIS=OK.TAXLIS, TAYLIS=OK.TAYLIS, TSECABLIS=OK.TSECABLIS, TSELIS=OK.TSELIS, UFMLIS=OK.UFMLIS, ULTLIS=OK.ULTLIS " &
                    "FROM CONFIG.DBO.LIS OK INNER JOIN CONFIGCLI.DBO.LIS D ON D.FRMLIS = OK.FRMLIS AND D.NOMLIS = OK.NOMLIS WHERE (OK.UFMLIS <> D.UFMLIS OR OK.UFMLIS = FORMAT(getdate(), 'yyyyMMdd'))", Config_ConnSql, False, True)

                'TXT
                Sql("DELETE D FROM CONFIGCLI.DBO.TXT D LEFT OUTER JOIN CONFIG.DBO.TXT OK ON D.FRMTXT = OK.FRMTXT AND D.NOMTXT = OK.NOMTXT WHERE OK.FRMTXT IS NULL", Config_ConnSql, False, True)
                ' Inserts for TXT, keyed on FRMTXT and NOMTXT, limited to forms not marked 'X'.
                Sql("INSERT INTO CONFIGCLI.DBO.TXT SELECT OK.* FROM CONFIG..TXT OK INNER JOIN CONFIG..FRM ON OK.FRMTXT = FRM.NOMFRM LEFT OUTER JOIN CONFIGCLI.DBO.TXT D ON D.FRMTXT = OK.FRMTXT AND D.NOMTXT = OK.NOMTXT WHERE D.FRMTXT IS NULL AND FRM.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.TXT SET ACATXT=OK.ACATXT, ACDTXT=OK.ACDTXT, ACETXT=OK.ACETXT, ACMTXT=OK.ACMTXT, ACTTXT=OK.ACTTXT, ANTTXT=OK.ANTTXT, APPTXT=OK.APPTXT, BORTXT=OK.BORTXT, BUSTXT=OK.BUSTXT, CALTXT=OK.CALTXT, CARTXT=OK.CARTXT, CFDTXT=OK.CFDTXT, CLDTXT=OK.CLDTXT, CLETXT=OK.CLETXT, COFTXT=OK.COFTXT, COLTXT=OK.COLTXT, CONTXT=OK.CONTXT, CSSTXT=OK.CSSTXT, DEFTXT=OK.DEFTXT, DIVTXT=OK.DIVTXT, EN1TXT=OK.EN1TXT, EN2TXT=OK.EN2TXT, EN3TXT=OK.EN3TXT, EN4TXT=OK.EN4TXT, FNOTXT=OK.FNOTXT, FORTXT=OK.FORTXT, FTATXT=OK.FTATXT, FTITXT=OK.FTITXT, HTMLTXT=OK.HTMLTXT, LISTXT=OK.LISTXT, MAVTXT=OK.MAVTXT, MAXTXT=OK.MAXTXT, MIVTXT=OK.MIVTXT, OBLTXT=OK.OBLTXT, OPTTXT=OK.OPTTXT, ORDTXT=OK.ORDTXT, ORTTXT=OK.ORTTXT, POXTXT=OK.POXTXT, POYTXT=OK.POYTXT, REPTXT=OK.REPTXT, SIGTXT=OK.SIGTXT, TABTXT=OK.TABTXT, TAXTXT=OK.TAXTXT, TAYTXT=OK.TAYTXT, TIPTXT=OK.TIPTXT, TXTTXT=OK.TXTTXT, UFMTXT=OK.UFMTXT, VISTXT=OK.VISTXT, WI1TXT=OK.WI1TXT, WI2TXT=OK.WI2TXT " &
                    "FROM CONFIG.DBO.TXT OK INNER JOIN CONFIGCLI.DBO.TXT D ON D.FRMTXT = OK.FRMTXT AND D.NOMTXT = OK.NOMTXT WHERE (OK.UFMTXT <> D.UFMTXT OR OK.UFMTXT = FORMAT(getdate(), 'yyyyMMdd'))", Config_ConnSql, False, True)
                'BOTID
                Sql("DELETE D FROM CONFIGCLI.DBO.CUA D LEFT OUTER JOIN CONFIG.DBO.CUA OK ON D.FRMCUA = OK.FRMCUA AND D.NOMCUA = OK.NOMCUA WHERE OK.FRMCUA IS NULL", Config_ConnSql, False, True)
                ' CUA rows, keyed on FRMCUA and NOMCUA, go through the same three steps.
                Sql("INSERT INTO CONFIGCLI.DBO.CUA SELECT OK.* FROM CONFIG..CUA OK INNER JOIN CONFIG..FRM ON OK.FRMCUA = FRM.NOMFRM LEFT OUTER JOIN CONFIGCLI.DBO.CUA D ON D.FRMCUA = OK.FRMCUA AND D.NOMCUA = OK.NOMCUA WHERE D.FRMCUA IS NULL AND FRM.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.CUA SET ACTCUA=OK.ACTCUA, CARCUA=OK.CARCUA, FNOCUA=OK.FNOCUA, FTACUA=OK.FTACUA, FTICUA=OK.FTICUA, O01CUA=OK.O01CUA, O02CUA=OK.O02CUA, O03CUA=OK.O03CUA, O04CUA=OK.O04CUA, O05CUA=OK.O05CUA, O06CUA=OK.O06CUA, O07CUA=OK.O07CUA, O08CUA=OK.O08CUA, O09CUA=OK.O09CUA, O10CUA=OK.O10CUA, POXCUA=OK.POXCUA, POYCUA=OK.POYCUA, TABCUA=OK.TABCUA, TAXCUA=OK.TAXCUA, TAYCUA=OK.TAYCUA, TXTCUA=OK.TXTCUA, UFMCUA=OK.UFMCUA, VISCUA=OK.VISCUA " &
                    "FROM CONFIG.DBO.CUA OK INNER JOIN CONFIGCLI.DBO.CUA D ON D.FRMCUA = OK.FRMCUA AND D.NOMCUA = OK.NOMCUA WHERE (OK.UFMCUA <> D.UFMCUA OR OK.UFMCUA = FORMAT(getdate(), 'yyyyMMdd'))", Config_ConnSql, False, True)

                'CUADROS
                Sql("DELETE D FROM CONFIGCLI.DBO.GRA D LEFT OUTER JOIN CONFIG.DBO.GRA OK ON D.FRMGRA = OK.FRMGRA AND D.LINGRA = OK.LINGRA WHERE OK.FRMGRA IS NULL", Config_ConnSql, False, True)
                ' GRA rows are keyed on FRMGRA and LINGRA rather than on a control name.
                Sql("INSERT INTO CONFIGCLI.DBO.GRA SELECT OK.* FROM CONFIG..GRA OK INNER JOIN CONFIG..FRM ON OK.FRMGRA = FRM.NOMFRM LEFT OUTER JOIN CONFIGCLI.DBO.GRA D ON D.FRMGRA = OK.FRMGRA AND D.LINGRA = OK.LINGRA WHERE D.FRMGRA IS NULL AND FRM.ESTFRM <> 'X'", Config_ConnSql, False, True)
                'Si no son diferentes verifica si todos tienen la misma fecha de modificación y fecha>hoy
                Sql("UPDATE CONFIGCLI.DBO.GRA SET ANCGRA=OK.ANCGRA, CARGRA=OK.CARGRA, COLGRA=OK.COLGRA, CORGRA=OK.CORGRA, GRAGRA=OK.GRAGRA, IMAGRA=OK.IMAGRA, OBSGRA=OK.OBSGRA, TABGRA=OK.TABGRA, UFMGRA=OK.UFMGRA " &
                    "FROM CONFIG.DBO.GRA OK INNER JOIN CONFIGCLI.DBO.GRA D ON D.FRMGRA = OK.FRMGRA AND D.LINGRA = OK.LINGRA WHERE (OK.UFMGRA <> D.UFMGRA OR OK.UFMGRA = FORMAT(getdate(), 'yyyyMMdd'))", Config_ConnSql, False, True)

                ' PRG and DIV are emptied outright for every valid option rather than synced from
                ' CONFIG.
                Sql("DELETE FROM CONFIGCLI.DBO.PRG", Config_ConnSql, False, True)
                Sql("DELETE FROM CONFIGCLI.DBO.DIV", Config_ConnSql, False, True)

            End If

            ' Option 2 stops after the database work. It jumps past copying, archiving and FTP,
            ' and at siguiente only options 1 and 3 upload the executable, so option 2 uploads
            ' nothing.
            If ConfigEn = "2" Then GoTo siguiente
            ' Option 1 only warns here; it still goes on to copy the MDB file and to build and
            ' upload the archives below.
            If ConfigEn = "1" Then
                MsgBox("Desde esta versión no se puede generar CONFIG.MDB")
            End If

            ' In production, option 1 copies the MDB and the batch from network shares into the
            ' FTPSOFYS staging folder. In development, every option that reaches here copies them
            ' from the local drive.
            If Comun_Publico.Glo_Desarrollo = False Then
                If ConfigEn = "1" Then
                    'Desde  el 15/10/2019 se envia la copia desde acá.
                    FileSystem.FileCopy("\\SERVIDORXP\CONFIGMDB\CONFIG.MDB", "\\SERVIDORHP2022\COMPARTIDO\ZACT7\CONFIG.MDB")
                    ' The update batch is staged next to the archives so it can be uploaded to
                    ' /varios later.
                    FileSystem.FileCopy("\\SERVIDORHP2022\COMPARTIDO\ZACT7\SERVACT7.BAT", Comun_Publico.AppDrive & "\FTPSOFYS\SERVACT7.BAT")
                End If
            Else
                FileSystem.FileCopy(AppDrive & "\WSOFYS-7\CONFIG.MDB", Comun_Publico.AppDrive & "\ZACT7\CONFIG.MDB")
                FileSystem.FileCopy(AppDrive & "\WSOFYS-7\CONFIG.MDB", Comun_Publico.AppDrive & "\FTPSOFYS\CONFIG.MDB")
                FileSystem.FileCopy(Comun_Publico.AppDrive & "\ZACT7\SERVACT7.BAT", Comun_Publico.AppDrive & "\FTPSOFYS\SERVACT7.BAT")
            End If

        End If

        ' The staging folder may already exist and the old archives may be missing, so errors from
        ' MkDir and Kill are ignored. Removing the old archives lets the existence checks below
        ' wait for fresh ones.
        On Error Resume Next
        FileSystem.MkDir(Comun_Publico.AppDrive & "\FTPSOFYS")

        'ARCHIVOS SOBRANTES A FUTURO
        FileSystem.Kill(Comun_Publico.AppDrive & "\FTPSOFYS\CYNONIA.ARJ")
        FileSystem.Kill(Comun_Publico.AppDrive & "\FTPSOFYS\CONFIG.ARJ")

        FileSystem.Kill(Comun_Publico.AppDrive & "\FTPSOFYS\S7-RPT.ARJ")
        FileSystem.Kill(Comun_Publico.AppDrive & "\FTPSOFYS\A7-RPT.ARJ")
        FileSystem.Kill(Comun_Publico.AppDrive & "\FTPSOFYS\A6-RPT.ARJ")

        FileSystem.Kill(Comun_Publico.AppDrive & "\FTPSOFYS\10-RDL.ARJ")
        ' Restores normal error handling so later failures are raised again.
        On Error GoTo 0

        ' Archives are built only for the program update, not for the report upload.
        If Listados = False Then
            If Comun_Publico.Glo_Desarrollo = False Then
                ' In production only option 1 builds CYNONIA.ARJ, from the copy of the executable
                ' on the update share.
                If ConfigEn = "1" Then Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ A " & Comun_Publico.AppDrive & "\FTPSOFYS\CYNONIA.ARJ \\SERVIDORHP2022\COMPARTIDO\ZACT7\cynonia.EXE", AppWinStyle.MaximizedFocus, False)
            Else
                ' Shell with Wait False returns as soon as ARJ starts, so the archives may not
                ' exist yet. Development builds both CONFIG.ARJ and CYNONIA.ARJ here for every
                ' option.
                Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ A " & Comun_Publico.AppDrive & "\FTPSOFYS\CONFIG.ARJ C:\FTPSOFYS\CONFIG.MDB", AppWinStyle.MaximizedFocus, False)
                Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ A " & Comun_Publico.AppDrive & "\FTPSOFYS\CYNONIA.ARJ C:\PUNTONET\00_FORM11\BIN\X64\RELEASE\CYNONIA.EXE", AppWinStyle.MaximizedFocus, False)
            End If

            If ConfigEn = "1" Then
                ' Polls for CONFIG.ARJ only in development, the only mode that builds it here. The
                ' nested empty loops are a busy delay between checks and keep the UI thread
                ' occupied.
                While Comun_Publico.Glo_Desarrollo And Existe_fic(Comun_Publico.AppDrive & "\FTPSOFYS\CONFIG.ARJ") = False
                    For n = 1 To 100000
                        For p As Integer = 1 To 10000
                        Next
                    Next
                End While

                ' Waits for CYNONIA.ARJ in both modes before the uploads start.
                While Existe_fic(Comun_Publico.AppDrive & "\FTPSOFYS\CYNONIA.ARJ") = False
                    For n = 1 To 100000
                        For p As Integer = 1 To 10000
                        Next
                    Next
                End While
            End If
        End If

        ' Without internet access Abre_Internet has already reported the error, so the routine
        ' just stops.
        conexionabierta = FtpBraletro.Abre_Internet()
        If conexionabierta = False Then
            Exit Sub
        End If
        strServerName = "ftp.braletro.example"
        strUserName = "jalmera@braletro.example"
        strPassword = "<FTP_PASSWORD>"

        ' The Conexion_Abierta result is not checked. A failed connection leaves bActiveSession
        ' False, so each Put_Fic below fails and sets Fic_Err.
        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, conexionabierta, True)

        ' DoEvents lets the window repaint between the long blocking WinINet calls.
        System.Windows.Forms.Application.DoEvents()
        If Listados Then
            ' Uploads every file that matches each pattern from the two report folders of the
            ' shared area, then closes the connection.
            Subir_Ficheros_ConfigCLI("\\SERVIDORHP2022\COMPARTIDO", "BRALETRO-S7", Patron7, "", IdPanta)
            Subir_Ficheros_ConfigCLI("\\SERVIDORHP2022\COMPARTIDO", "BRALETRO-10", Patron10, "", IdPanta)
            Desconecta()
        Else
            ' n acts as a retry flag: 1 keeps the loop going and 0 ends it after a successful
            ' upload.
            n = 1
            If ConfigEn = "1" Then
                Do Until n = 0
                    ' Uploads CONFIG.ARJ to /wsofys-7 and, on failure, asks whether to try again;
                    ' No is the default and abandons the upload.
                    FtpBraletro.Put_Fic(Comun_Publico.AppDrive & "\FTPSOFYS\CONFIG.ARJ", "CONFIG.ARJ", "ftp.braletro.example", "/wsofys-7", Fic_Err, True, True)
                    If Fic_Err Then
                        If MsgBoxResult.Yes = MsgBox("¿Deseas reintentar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                            n = 1
                        Else
                            Exit Do
                        End If
                    Else
                        n = 0
                    End If
                Loop
            End If

            System.Windows.Forms.Application.DoEvents()
            If ConfigEn = "1" Then
                ' Same retry-until-declined logic for CYNONIA.ARJ, written with Exit Do instead of
                ' a counter.
                Do
                    FtpBraletro.Put_Fic(Comun_Publico.AppDrive & "\FTPSOFYS\CYNONIA.ARJ", "CYNONIA.ARJ", "ftp.braletro.example", "/wsofys-7", Fic_Err, True, True)
                    If Fic_Err Then
                        If MsgBoxResult.Yes <> MsgBox("¿Deseas reintentar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                System.Windows.Forms.Application.DoEvents()
                ' The update batch goes to /varios once, with no retry, and its error flag is not
                ' checked.
                Put_Fic(Comun_Publico.AppDrive & "\FTPSOFYS\SERVACT7.BAT", "SERVACT7.BAT", "ftp.braletro.example", "/varios", Fic_Err, True, True)

            End If
            ' Closes the first account before connecting with the second, because ConectaFtp
            ' returns at once while a session is active.
            FtpBraletro.Desconecta()

            ' Option 1 also publishes both archives under /public_html/wsofys-7 through a second
            ' account, uploading each once without retry.
            If ConfigEn = "1" Then
                strServerName = "ftp.braletro.example"
                strUserName = "braletro"
                strPassword = "<FTP_PASSWORD_2>"

                ' hOpen from the earlier Abre_Internet is still valid, because Desconecta closes
                ' only the connection handle.
                FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, conexionabierta, True)

                System.Windows.Forms.Application.DoEvents()
                FtpBraletro.Put_Fic(Comun_Publico.AppDrive & "\FTPSOFYS\CYNONIA.ARJ", "CYNONIA.ARJ", "ftp.braletro.example", "/public_html/wsofys-7", Fic_Err, True, True)

                System.Windows.Forms.Application.DoEvents()
                FtpBraletro.Put_Fic(Comun_Publico.AppDrive & "\FTPSOFYS\CONFIG.ARJ", "CONFIG.ARJ", "ftp.braletro.example", "/public_html/wsofys-7", Fic_Err, True, True)

            End If

            System.Windows.Forms.Application.DoEvents()
            ' Runs even when the second connection was never made; Desconecta skips the close when
            ' hConnection is 0.
            FtpBraletro.Desconecta()
        End If

        System.Windows.Forms.Application.DoEvents()

' Reached by every path through this routine, including the jump for option 2.
siguiente:
        ' Options 1 and 3 hand the executable on the shared update folder to
        ' Subir_Ficheros_ConfigCLI.
        If ConfigEn = "1" Or ConfigEn = "3" Then
            Subir_Ficheros_ConfigCLI("\\SERVIDORHP2022\COMPARTIDO", "ZACT7", "CYNONIA.EXE", "", IdPanta)
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Arrow
        MsgBox("Comunicación finalizada")

    End Sub
    ''' <summary>
    ''' Sends one local file to a given FTP server over its own connection. The remote name is
    ''' Nombre_Destino when given; otherwise it is the name Comun_Publico.Nombre_Fichero derives
    ''' from Fichero. FtpError reports the upload result, and when the internet session cannot be
    ''' opened the routine returns without setting it.
    ''' </summary>
    Public Sub Envia_1_Fichero_ftp(ByVal Fichero As String, ByVal Web As String, ByVal Usuario As String, ByVal Password As String,
            ByVal Dir_Destino As String, ByRef FtpError As Boolean, Optional ByVal Nombre_Destino As String = "")

        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim conexionabierta As Boolean

        If Abre_Internet() = False Then
            Exit Sub
        End If
        strServerName = Web
        strUserName = Usuario
        strPassword = Password

        ' The connection result is not checked; if the connection failed, Put_Fic finds no active
        ' session and sets FtpError.
        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, conexionabierta, True)

        If Nombre_Destino <> "" Then
            FtpBraletro.Put_Fic(Fichero, Nombre_Destino, Web, Dir_Destino, FtpError)
        Else
            FtpBraletro.Put_Fic(Fichero, Comun_Publico.Nombre_Fichero(Fichero), Web, Dir_Destino, FtpError)
        End If
        FtpBraletro.Desconecta()

    End Sub
    ''' <summary>
    ''' Downloads &lt;name&gt; from remote folder Dir_Destino into the local path Fichero, where
    ''' &lt;name&gt; is what Comun_Publico.Nombre_Fichero derives from Fichero. The download error
    ''' flag stays local and is not returned.
    ''' </summary>
    Public Sub Recibe_1_Fichero_ftp(ByVal Fichero As String, ByVal Web As String, ByVal Usuario As String, ByVal Password As String,
           ByVal Dir_Destino As String)

        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim conexionabierta As Boolean
        Dim Fic_Err As Boolean

        If Abre_Internet() = False Then
            Exit Sub
        End If
        strServerName = Web
        strUserName = Usuario
        strPassword = Password

        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, conexionabierta, True)

        FtpBraletro.Get_Fic(Comun_Publico.Nombre_Fichero(Fichero), Fichero, Web, Dir_Destino, Fic_Err)

        FtpBraletro.Desconecta()

    End Sub
    'enviamos la aplicación de la actualización
    Public Sub Envia_Abe_Braletro(IdPanta As Short)
        ' Publishes only the executable. It refreshes the copy under \0, uploads \0\CYNONIA.ARJ to
        ' /public_html/wsofys-7 and passes the build folder to Subir_Ficheros_ConfigCLI. It does
        ' not call Abre_Internet, so it needs hOpen from an earlier call; with hOpen at 0,
        ' ConectaFtp does not connect and the upload only sets fic_err.
        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim conexionabierta As Boolean
        Dim fic_err As Boolean = False

        ' The old files may be absent and the copy may fail; errors are ignored for these three
        ' steps.
        On Error Resume Next
        FileSystem.Kill(AppDrive & "\0\CYNONIA.ARJ")
        FileSystem.Kill(AppDrive & "\0\CYNONIA.EXE")
        FileSystem.FileCopy(AppDrive & "\PUNTONET\00_FORM11\BIN\X64\RELEASE\CYNONIA.EXE", AppDrive & "\0\CYNONIA.EXE")
        On Error GoTo 0

        strServerName = "ftp.braletro.example"
        strUserName = "braletro"
        strPassword = "<FTP_PASSWORD_2>"

        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, conexionabierta, True)

        FtpBraletro.Put_Fic(AppDrive & "\0\CYNONIA.ARJ", "CYNONIA.ARJ", "ftp.braletro.example", "/public_html/wsofys-7", fic_err)
        FtpBraletro.Desconecta()

        Subir_Ficheros_ConfigCLI(AppDrive & "\PUNTONET\00_FORM11\BIN\X64\RELEASE", "", "CYNONIA.EXE", "", IdPanta)

        System.Windows.Forms.Cursor.Current = Cursors.Arrow
        MsgBox("***** Comunicación finalizada *****")

    End Sub
    ''' <summary>
    ''' Uploads one file over SFTP with WinSCP, independent of the WinINet handles. SFTPError is set
    ''' True only when an exception is raised, for example while opening the session; failed
    ''' transfers are shown in message boxes without setting it.
    ''' </summary>
    Public Sub Envia_1_Fichero_SFTP(ByVal Fichero As String, ByVal Sftp As String, ByVal Usuario As String, ByVal Password As String,
        ByVal Dir_Destino As String, ByRef SFTPError As Boolean)

        ' Abre_Internet acts only as a connectivity check here; the WinSCP session does not use
        ' hOpen.
        If Abre_Internet() = False Then
            Exit Sub
        End If
        'GRABA CON SFTP
        'Subir el fichero a la web indicada

        Dim oSessionOptions As WinSCP.SessionOptions
        oSessionOptions = New WinSCP.SessionOptions
        Try
            ' Both branches build the same options, except that this one sets port 22 explicitly
            ' while the other leaves WinSCP's default port.
            If Comun_Publico.Empresa("PELVIVIA") Then
                ' Setup session options
                With oSessionOptions
                    .PortNumber = 22
                    .Protocol = WinSCP.Protocol.Sftp
                    .HostName = Sftp
                    .UserName = Usuario
                    .Password = Password
                    .SshHostKeyFingerprint = "ssh-rsa 2048 03:61:c4:98:f1:ff:7d:23:97:51:07:13:88:b8:c5:55"
                    .SshHostKeyPolicy = WinSCP.SshHostKeyPolicy.GiveUpSecurityAndAcceptAny
                    .Protocol = WinSCP.Protocol.Sftp
                End With
            Else
                With oSessionOptions
                    .Protocol = WinSCP.Protocol.Sftp
                    .HostName = Sftp
                    .UserName = Usuario
                    .Password = Password
                    .SshHostKeyFingerprint = "ssh-rsa 2048 03:61:c4:98:f1:ff:7d:23:97:51:07:13:88:b8:c5:55"
                    .SshHostKeyPolicy = WinSCP.SshHostKeyPolicy.GiveUpSecurityAndAcceptAny
                    .Protocol = WinSCP.Protocol.Sftp
                End With
            End If
            ' Using disposes the session, which also closes the connection when Open or PutFiles
            ' throws.
            Using mSession As New WinSCP.Session
                'Connect
                mSession.Open(oSessionOptions)

                Dim mTransferOptions As WinSCP.TransferOptions
                mTransferOptions = New WinSCP.TransferOptions
                ' Binary mode transfers the file byte for byte, with no line-ending conversion.
                mTransferOptions.TransferMode = WinSCP.TransferMode.Binary

                Dim mTransferResult As WinSCP.TransferOperationResult
                ' When Comun_Publico.Empresa reports this installation, Dir_Destino is taken as
                ' the full remote target. Otherwise the local file name is appended: Dir_Destino
                ' /in and a Fichero whose Nombre_Fichero is a.txt give /in/a.txt.
                If Comun_Publico.Empresa("BELROTIX") Then
                    ' The third argument, False, keeps the local file after the upload.
                    mTransferResult = mSession.PutFiles(Fichero, Dir_Destino, False, mTransferOptions)
                Else
                    mTransferResult = mSession.PutFiles(Fichero, Dir_Destino & "/" & Comun_Publico.Nombre_Fichero(Fichero), False, mTransferOptions)
                End If

                Dim n As Integer
                ' Each failure is written to the console and also shown in its own message box.
                If Not mTransferResult.IsSuccess Then
                    Console.WriteLine("")
                    Console.WriteLine("Error al enviar archivo a Sftp")
                    For n = 0 To mTransferResult.Failures.Count - 1
                        Console.WriteLine(mTransferResult.Failures.Item(n))
                        MsgBox("AVISO: Error al enviar el fichero " & Fichero & " a " & Sftp & " " & mTransferResult.Failures.Item(n).ToString)
                    Next
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine("")
            Console.WriteLine("Error al conectar con Sftp")
            Console.WriteLine("Error: {0}", ex)
            MsgBox("AVISO: Error al enviar el fichero " & Fichero & " a " & Sftp & vbCrLf & vbCrLf & ex.ToString)
            SFTPError = True
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Packs the company's data files that match Patron into &lt;Glo_EmpDir&gt;.ARJ under \WSOFYS-7
    ''' and uploads it to /datos. It stops early if Version7.Arj_Compatible rejects Glo_Path or
    ''' internet access fails.
    ''' </summary>
    Public Sub Envia_Datos7(ByVal Patron As String)
        'COMO SI FUERA UNA COPIA DE SEGURIDAD
        Dim Conexion_Abierta As Boolean
        Dim Fic_Err As Boolean = False

        If Version7.Arj_Compatible(Comun_Publico.Glo_Path) = False Then Exit Sub

        If Abre_Internet() = False Then Exit Sub
        Dim strServerName As String = "ftp.braletro.example"
        Dim strUserName As String = "jalmera@braletro.example"
        Dim strPassword As String = "<FTP_PASSWORD>"

        ' The result is not checked; a failed connection shows up as a Put_Fic error.
        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, Conexion_Abierta, True)

        'Por si tiene un aprevio lo borramos.
        On Error Resume Next
        ' Removing the old archive makes the existence check below wait for the new one.
        FileSystem.Kill(Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ")
        On Error GoTo 0
        ' A pattern that Comun_Publico.Nada reports as empty means all files.
        If Comun_Publico.Nada(Patron) Then Patron = "*.*"

        ' ARJ A adds Glo_Path & Patron to an archive named without extension, and the check below
        ' expects the same name plus .ARJ. With Glo_EmpDir EMP01 and Patron *.*, it packs
        ' Glo_Path*.* into \WSOFYS-7\EMP01.ARJ. No separator is added, so Glo_Path has to end with
        ' one.
        Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ A " & Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & " " & Comun_Publico.Glo_Path & Patron, AppWinStyle.MaximizedFocus, False)

        ' Shell returns at once, so the user paces the wait: each OK re-checks, and the loop ends
        ' only once the archive exists.
        While Existe_fic(Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ") = False
            MsgBox("El fichero " & Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ no existe. Pulse Aceptar para reintentar")
        End While

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' The upload sets Fic_Err, but nothing reads it afterwards.
        FtpBraletro.Put_Fic(Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ", Comun_Publico.Glo_EmpDir & ".ARJ", "ftp.braletro.example", "/datos", Fic_Err)
        System.Windows.Forms.Cursor.Current = Cursors.Arrow

        FtpBraletro.Desconecta()
        MsgBox("Comunicación finalizada")
    End Sub

    ''' <summary>
    ''' Downloads &lt;Glo_EmpDir&gt;.ARJ from /datos and extracts it over Glo_PathSin with the
    ''' persistent data connection closed. In development it then offers to delete company archives
    ''' from the server. Once connected, every path ends at the Desconecta near the bottom.
    ''' </summary>
    Public Sub Recibe_Datos7()
        Dim Conexion_Abierta As Boolean
        Dim FtpError As Boolean
        Dim Fic_Err As Boolean

        If Version7.Arj_Compatible(Comun_Publico.Glo_Path) = False Then Exit Sub
        FtpError = False

        If Abre_Internet() = False Then Exit Sub
        Dim strServerName As String = "ftp.braletro.example"
        Dim strUserName As String = "jalmera@braletro.example"
        Dim strPassword As String = "<FTP_PASSWORD>"

        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, Conexion_Abierta, True)

        'Por si tiene un aprevio lo borramos.
        On Error Resume Next
        ' Deleting the local copy first lets the existence check below tell whether this download
        ' arrived.
        FileSystem.Kill(Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ")
        On Error GoTo 0

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Do
            FtpBraletro.Get_Fic(Comun_Publico.Glo_EmpDir & ".ARJ", Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ", "ftp.braletro.example", "/datos", Fic_Err)

            System.Windows.Forms.Cursor.Current = Cursors.Arrow
            ' Success is judged by the file existing locally rather than by Fic_Err. A declined
            ' retry jumps to borrar and skips extraction.
            If Existe_fic(Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & ".ARJ", True) = False Then
                If MsgBoxResult.Yes <> MsgBox("¿Deseas reintentar?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                    GoTo borrar
                End If
            Else
                Exit Do
            End If
        Loop

        ' Closes the persistent Access connection, when Siempre_Abierta keeps one, before ARJ
        ' writes over the data files; it is reopened after the user confirms.
        If Comun_Publico.Siempre_Abierta Then Datos_Access.Conexion_Cierra(False)

        'con esto corregimos el error 75 ya que arj creaba el directorio pusieramos el modo que pusieramos
        Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ E " & Comun_Publico.AppDrive & "\WSOFYS-7\" & Comun_Publico.Glo_EmpDir & "  " & Comun_Publico.Glo_PathSin, AppWinStyle.MaximizedFocus, False)

        ' Shell did not wait for ARJ, so this message box is the pause: the user confirms that
        ' extraction has finished before the connection is reopened.
        MsgBox("Pulsa intro cuando haya acabado la descompresión del archivo. " & vbCr _
               & "NOTA: El parámetro TIE debe ser igual en la empresa que envió los datos y en la empresa que recibe." & vbCr _
               & " Si no es igual, puede renombrar ahora los " & Comun_Publico.Glo_EmpDir & ".TRA")

        If Comun_Publico.Siempre_Abierta Then Datos_Access.Conexion_Abre(False)
' borrar is also reached when the user gives up on the download.
borrar:
        If Glo_Desarrollo Or Glo_DesarrolloBraletro Then
            If MsgBoxResult.Yes = MsgBox("¿Deseas borrar los datos de las empresas de la web?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                Dim tb_fic As New Collection
                Dim items As String
                ' Passing False makes ftp_dir call ConectaFtp, which returns at once because this
                ' session is still active. Desconectar False keeps the connection open for
                ' ftp_borra.
                tb_fic = ftp_dir(False, "/datos", "ftp.braletro.example", True, FtpError)

                If tb_fic IsNot Nothing Then
                    For Each items In tb_fic '' En 'items' guarda el nommbre de cada fichero
                        If MsgBoxResult.Yes = MsgBox("¿Deseas borrar los datos de " & items & " de la web?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                            ' Each file is deleted only after its own confirmation, and the folder
                            ' is given as the relative name datos.
                            ftp_borra("datos", items, "ftp.braletro.example")
                        End If
                    Next
                End If
            End If
        End If

        FtpBraletro.Desconecta()
        MsgBox("Comunicación finalizada")
    End Sub

    Public Sub Recibe_Braletro(Todo As Boolean, IdPanta As Short)

        Dim FtpError As Boolean
        Dim n As Integer
        Dim Directorios() As String
        Dim W_Lista As Collection = New Collection
        Dim dr As DataRow
        Dim DS_Conn As DataSet = Nothing
        Dim Pto_Activo As String = ""
        ' Direct connection to the source CONFIGCLI, used to read each changed row in full before
        ' Datos.Graba writes it locally.
        Dim Conn_Temp As String = "Data Source=sofysvirtual2.example;Initial Catalog=CONFIGCLI;User ID=userconfigcli;Password=<CONFIGCLI_PASSWORD>;persist security info=True;" &
                       "packet size=4096;Connect Timeout=300;APP=Jalmera_ADMIN;WSID=CONFIGCLISTD|CONFIGCLI"

        ' Installations whose BRALETRO-ACT parameter is N may not download updates.
        If Comun_Publico.Par("BRALETRO-ACT") = "N" Then
            MsgBox("No se puede descargar la actualización. Póngase en contacto con el servicio técnico de Braletro Informática")
            Exit Sub
        End If

        ' The value returned for "!HOY" serves as the update date. It is formatted yymmdd for the
        ' snapshot folder and yyyymmdd for the change filters and the report name.
        Dim VersionServidor As String = Version7.Dato_Especial("!HOY", "", "")

        Dim Existe_nueva As Boolean = False
        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String

        Dim Conexion_Abierta As Boolean

        ' Starts from a clean session state; Abre_Internet further down sets hOpen again before
        ' connecting.
        bActiveSession = False
        hOpen = 0
        hConnection = 0
        '0 ; obtener ficheros FTP con comando «LIST»
        '1 ; obtener ficheros FTP con comando «NLST»
        '2 ; obtener ficheros FTP con el comando «NLST -al»

        dwType = 2

        ' Every archive step below shells ARJ.EXE from \WSOFYS-7, so the update is refused without
        ' it.
        If Comun_Publico.Existe_fic(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ.EXE") = False Then
            MsgBox("AVISO: No existe el programa " & Comun_Publico.AppDrive & "\WSOFYS-7\ARJ" & vbCrLf &
               "ARJ.EXE es necesario para poder realizar la descarga" & vbCrLf & vbCrLf & "   Proceso finalizado", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Snapshot folder for the update date, ZACT7.yymmdd under Glo_PathSinEmp, holding the
        ' batch and the program as they were before this update.
        Dim DirFile As String = Comun_Publico.Glo_PathSinEmp & "ZACT7." & Comun_Publico.formato(VersionServidor, "yymmdd")


        ' Only the first update of a given date creates and fills the snapshot, so later runs on
        ' the same date keep the earliest copy.
        If Comun_Publico.Existe_dir(DirFile) = False Then
            FileSystem.MkDir(DirFile)
            FileSystem.MkDir(DirFile & "\wsofys-7")
            ' XCOPY /S /Y copies without prompting. Shell does not wait, so the copies run
            ' alongside the steps that follow.
            Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\servact7.bat" & " " & DirFile & " /SY")
            ' MDB files are kept only for installations not on SQL Server.
            If Comun_Publico.SqlServer = False Then Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\wsofys-7\*.mdb " & DirFile & "\wsofys-7 /SY")
            If Comun_Publico.Existe_dir(DirFile & "\wsofys-7") = False Then FileSystem.MkDir(DirFile & "\wsofys-7")
            Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\wsofys-7\*.exe " & DirFile & "\wsofys-7 /SY")

        End If


        ' DirFile now names ZACT7.ANT and keeps this value to the end, where the non-SQL branch
        ' uses it again.
        DirFile = Comun_Publico.Glo_PathSinEmp & "ZACT7.ANT"
        If Comun_Publico.Existe_dir(DirFile) = False Then
            FileSystem.MkDir(DirFile)
            FileSystem.MkDir(DirFile & "\wsofys-7")
            Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\servact7.bat" & " " & DirFile & " /SY")
            If Comun_Publico.SqlServer = False Then Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\wsofys-7\*.mdb " & DirFile & "\wsofys-7 /SY")
            Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\wsofys-7\*.exe " & DirFile & "\wsofys-7 /SY")
        End If

        'Actualizamos el programa WSOFYS-7

        On Error Resume Next
        ' Errors are ignored from here to the read-only check, so a missing folder or file does
        ' not stop the pruning and setup.
        Directorios = Version7.Directorios(Comun_Publico.Glo_PathSinEmp & "ZACT7*", Comun_Publico.Glo_PathSinEmp)
        Dim Contar As Integer

        ' Keeps the number of archived ZACT7* folders bounded. When the highest index exceeds 7,
        ' folders other than the live ZACT7 are deleted from index 1 upward until the highest
        ' index minus the deletions is at most 6; with UBound 10, four folders go. Which folders
        ' go depends on the order Version7.Directorios returns.
        If UBound(Directorios) > 7 Then
            Contar = 0
            For n = 1 To UBound(Directorios)
                ' The live ZACT7 folder is never removed. Each archived folder is emptied
                ' subfolder by subfolder because RmDir needs an empty directory.
                If Directorios(n) <> Comun_Publico.Glo_PathSinEmp & "ZACT7" Then
                    Contar = Contar + 1
                    FileSystem.Kill(Directorios(n) & "\wsofys-7\*.*")
                    FileSystem.RmDir(Directorios(n) & "\wsofys-7")
                    FileSystem.Kill(Directorios(n) & "\braletro-s7\*.*")
                    FileSystem.RmDir(Directorios(n) & "\braletro-s7")
                    FileSystem.Kill(Directorios(n) & "\braletro-10\*.*")
                    FileSystem.RmDir(Directorios(n) & "\braletro-10")
                    FileSystem.Kill(Directorios(n) & "\ayuda-7\*.*")
                    FileSystem.RmDir(Directorios(n) & "\ayuda-7")
                    FileSystem.Kill(Directorios(n) & "\*.*")
                    FileSystem.RmDir(Directorios(n))
                    If UBound(Directorios) - Contar <= 6 Then Exit For
                End If
            Next n
        End If

        Dim Cajamensaje As String
        ' Builds the list of archived update folders shown in the final message on the non-SQL
        ' path.
        Cajamensaje = "Tiene archivadas las siguientes actualizaciones: " & vbCrLf
        For n = 1 To UBound(Directorios)
            If Directorios(n) <> Comun_Publico.Glo_PathSinEmp & "ZACT7" Then
                Cajamensaje = Cajamensaje & LCase(Directorios(n)) & "  "
            End If
        Next n

        ' Creates the live ZACT7 tree if missing; for an existing folder, the error is ignored by
        ' On Error Resume Next.
        FileSystem.MkDir(Comun_Publico.Glo_PathSinEmp & "ZACT7")
        'Actualizamos el programa WSOFYS-7

        FileSystem.MkDir(Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7")
        ' Old archives are removed so that extraction cannot pick up a previous download.
        FileSystem.Kill(Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\cynonia.arj")
        FileSystem.Kill(Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\config.arj")

        On Error GoTo 0
        ' Stops before any download when the update folders are read-only.
        If Comun_Publico.Solo_Lectura(Comun_Publico.Glo_PathSinEmp & "zact7") Or Comun_Publico.Solo_Lectura(Comun_Publico.Glo_PathSinEmp & "zact7\wcynonia") Then
            MsgBox("No se pudo descargar la actualización")
            Exit Sub
        End If

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        '1ª PASADA. ATUALIZAR VERSIONES DE CONFIG.MDB PARA TESTAJUSTE Y JALMERA

        '2ª PASADA. ATUALIZAR VERSIONES ÚLTIMAS ACTUALES DE JALMERA-7, CONFIG.MDB Y EJECUTABLE (CYNONIA.EXE)

        'Actualizar por ejecución de consultas directamente sobre la BADC del CONFIGCLI del Servidor
        Dim W_Reg As DataRow

        ' When this machine's configuration connection already points at the source server there
        ' is nothing to pull, so the table sync is skipped. UCase makes the match
        ' case-insensitive.
        If InStr(UCase(Comun_Publico.Config_ConnSql), "SOFYSVIRTUAL") > 0 Then
            'No actualizar en caso de servidor directo. La actualiza ...
        ElseIf Comun_Publico.SqlServer = True Then 'Dejamos actualizar el cofnigcli antes que el mdb solo para ir mas rapido
            ' The HER-SAL button stays disabled during the sync and is enabled again when the
            ' block completes.
            Forms(IdPanta).Panta.Boton("HER-SAL").Enabled = False
            ' Only the sa login creates the linked server and its login mapping, and only when the
            ' name is not registered yet.
            If Comun_Publico.Glo_SqlUser = "sa" Then
                DS_Conn = Datos.Sel("SELECT SRVNAME FROM MASTER..SYSSERVERS WHERE SRVNAME LIKE '%sofysvirtual2.example%'")
                If DS_Conn.Tables(0).Rows.Count = 0 Then
                    Sql("EXEC sp_addlinkedserver 'sofysvirtual2.example', 'SQL Server'", "", False, True)
                    Sql("EXEC sp_addlinkedsrvlogin 'sofysvirtual2.example', false, NULL, 'userconfigcli', '<CONFIGCLI_PASSWORD>'", "", False, True)
                End If
            End If


            ' Every sync statement below reads through the linked server, so if it is missing the
            ' update ends.
            DS_Conn = Datos.Sel("SELECT SRVNAME FROM MASTER..SYSSERVERS WHERE SRVNAME LIKE '%sofysvirtual%'")
            If DS_Conn.Tables(0).Rows.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe el servidor vinculado CONFIGCLI" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            ' WHERE 1=0 returns the table's columns without rows, which checks both that the table
            ' exists and which columns it has. A DataSet with no tables is taken as a missing
            ' table.
            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..FRM WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla FRM en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            ' Adds the change-stamp column when missing. Its default '00000000' never equals a
            ' yyyymmdd date, so every existing row counts as changed and is refreshed once by the
            ' sync below.
            If DS_Conn.Tables(0).Columns.IndexOf("UFMFRM") = -1 Then
                'UFMFRM
                Sql("ALTER TABLE CONFIGCLI..FRM ADD UFMFRM CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            ' The same existence and stamp-column check is repeated for BOT, LBL, LIS, TXT, CUA
            ' and GRA.
            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..BOT WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla BOT en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            If DS_Conn.Tables(0).Columns.IndexOf("UFMBOT") = -1 Then
                'UFMBOT
                Sql("ALTER TABLE CONFIGCLI..BOT ADD UFMBOT CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..LBL WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla LBL en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            If DS_Conn.Tables(0).Columns.IndexOf("UFMLBL") = -1 Then
                'UFMLBL
                Sql("ALTER TABLE CONFIGCLI..LBL ADD UFMLBL CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..LIS WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla LIS en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            If DS_Conn.Tables(0).Columns.IndexOf("UFMLIS") = -1 Then
                'UFMLIS
                Sql("ALTER TABLE CONFIGCLI..LIS ADD UFMLIS CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..TXT WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla TXT en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            If DS_Conn.Tables(0).Columns.IndexOf("UFMTXT") = -1 Then
                'UFMTXT
                Sql("ALTER TABLE CONFIGCLI..TXT ADD UFMTXT CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..CUA WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla CUA en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            If DS_Conn.Tables(0).Columns.IndexOf("UFMCUA") = -1 Then
                'UFMCUA
                Sql("ALTER TABLE CONFIGCLI..CUA ADD UFMCUA CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            DS_Conn = Datos.Sel("SELECT * FROM CONFIGCLI..GRA WHERE 1=0")
            If DS_Conn.Tables.Count = 0 Then
                MsgBox("No puede descargar la actualización. No existe la tabla GRA en el CONFIGCLI local" & vbCrLf & vbCrLf & "Contacte con Braletro Informática")
                Exit Sub
            End If

            If DS_Conn.Tables(0).Columns.IndexOf("UFMGRA") = -1 Then
                'UFMGRA
                Sql("ALTER TABLE CONFIGCLI..GRA ADD UFMGRA CHAR(8) NOT NULL DEFAULT '00000000'", "", False, True)
            End If

            Dim DSC As DataSet

            ' A local data file whose BOT and TXT tables are both empty is first seeded through
            ' Version7.Carga_Config_bak.
            If Comun_Publico.Existe_fic(AppDrive & "\SQLDATOS\CONFIGCLI_DATA.mdf") Then
                DSC = Datos.Sel("SELECT COUNT(*) FROM CONFIGCLI..BOT")
                If DSC.Tables(0).Rows(0).Item(0) = 0 Then
                    DSC = Datos.Sel("SELECT COUNT(*) FROM CONFIGCLI..TXT")
                    If DSC.Tables(0).Rows(0).Item(0) = 0 Then
                        Version7.Carga_Config_bak(IdPanta)
                    End If
                End If
            End If

            ' Msg1 shows progress, and DoEvents repaints it during the long linked-server queries.
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando AME "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' As on the sending side, AME, COL and FIC only gain missing keys. COLLATE on the join
            ' avoids collation conflicts between the two servers.
            Sql("INSERT INTO CONFIGCLI.DBO.AME " &
        "SELECT X.* FROM [sofysvirtual2.example].CONFIGCLI.DBO.AME X LEFT OUTER JOIN CONFIGCLI.DBO.AME Y ON X.CODAME = Y.CODAME WHERE Y.CODAME IS NULL", "", False, True)
            Sql("INSERT INTO CONFIGCLI.DBO.COL " &
            "SELECT X.* FROM [sofysvirtual2.example].CONFIGCLI.DBO.COL X LEFT OUTER JOIN CONFIGCLI.DBO.COL Y ON X.FICCOL COLLATE Modern_Spanish_CI_AI = Y.FICCOL AND X.NOMCOL COLLATE Modern_Spanish_CI_AI = Y.NOMCOL WHERE Y.FICCOL IS NULL", "", False, True)
            Sql("INSERT INTO CONFIGCLI.DBO.FIC " &
            "SELECT X.* FROM [sofysvirtual2.example].CONFIGCLI.DBO.FIC X LEFT OUTER JOIN CONFIGCLI.DBO.FIC Y ON X.CODFIC COLLATE Modern_Spanish_CI_AI = Y.CODFIC WHERE Y.CODFIC IS NULL", "", False, True)

            Forms(IdPanta).Panta.Msg1.Text = "Actualizando FRM "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' Datos.Graba writes updates through Config_ConnSql, so an empty one is built here for
            ' the local CONFIGCLI. Setting Config_Sql later routes the executable download through
            ' CONFIGCLI.
            If Config_ConnSql = "" Then
                Config_ConnSql = Datos.Genera_Cnn("SQLSERVER|" & Comun_Publico.Glo_Dns & "|CONFIGCLI|" & Comun_Publico.Glo_SqlUser & "|" & Comun_Publico.Glo_SqlPass & "|CONFIGCLI LOCAL")
                Config_Sql = True
            End If

            ' Forms no longer present on the source are deleted locally.
            Sql("DELETE D FROM CONFIGCLI.DBO.FRM D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM OK ON D.NOMFRM COLLATE Modern_Spanish_CI_AI = OK.NOMFRM WHERE OK.NOMFRM IS NULL", "", False, True)
            ' Replace turns the column list into qualified names. "SELECT OK." & "NOMFRM, TITFRM"
            ' becomes SELECT OK.NOMFRM,OK. TITFRM, so every column after the first also gets OK.;
            ' UFMFRM is added separately as OK.UFMFRM.
            DS_Conn = Datos.Sel("SELECT OK." & Replace("NOMFRM, TITFRM, FICFRM, FI1FRM, " &
             "FI2FRM, POXFRM, POYFRM, TAXFRM, " &
             "TAYFRM, TABFRM, TAAFRM, PTXFRM, " &
             "PTYFRM, TTXFRM, TTYFRM, ESTFRM, " &
             "TIPFRM, T00FRM, T01FRM, T02FRM, " &
             "T03FRM, T04FRM, T05FRM, T06FRM, " &
             "T07FRM, T08FRM, T09FRM, T10FRM, " &
             "T11FRM, T12FRM, T13FRM, T14FRM, " &
             "T15FRM, T16FRM, T17FRM, T18FRM, " &
             "T19FRM, T20FRM, AIAFRM, AFAFRM, " &
             "AIMFRM, AFMFRM, AIBFRM, AFBFRM, " &
             "IMAFRM, LISFRM, TALFRM, PLXFRM, " &
             "PLYFRM, TLXFRM, TLYFRM, SELFRM, " &
             "CONFRM, CFOFRM, TSEFRM, NSEFRM, " &
             "POSFRM, FOCFRM, PASFRM, DATFRM, " &
             "TECFRM, ABRFRM, ACIFRM, AAGFRM, " &
             "ADGFRM, FSEFRM, FOAFRM, FOMFRM, " &
             "ACLFRM, CORFRM, ACVFRM, FOBFRM, " &
             "ATAFRM, PA1FRM, PA2FRM, AVIFRM, " &
             "COLFRM, COFFRM, CLLFRM, CFLFRM, " &
             "CLSFRM, CFSFRM, FNOFRM, FTIFRM, " &
             "FTAFRM, AACFRM, AATFRM, SEUFRM, " &
             "CLTFRM, CFTFRM", "FRM,", "FRM,OK.") & ",OK.UFMFRM " &
            "FROM [sofysvirtual2.example].CONFIGCLI.DBO.FRM OK " &
               "LEFT OUTER JOIN CONFIGCLI.DBO.FRM D ON D.NOMFRM COLLATE Modern_Spanish_CI_AI = OK.NOMFRM AND D.NOMFRM COLLATE Modern_Spanish_CI_AI = OK.NOMFRM " &
                "WHERE D.NOMFRM IS NULL AND OK.ESTFRM <> 'X'")
            ' New forms are written one row at a time through Datos.Graba with mode "A".
            For Each W_Reg In DS_Conn.Tables(0).Rows
                Forms(IdPanta).Panta.Msg1.Text = "Descargando FRM " & W_Reg("NOMFRM")
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Datos.Graba("FRM", W_Reg, "A", "")
            Next
            ' Picks forms whose stamp differs from the local one or equals the update date, the
            ' same rule the sending side uses.
            DS_Conn = Datos.Sel("SELECT OK.NOMFRM FROM [sofysvirtual2.example].CONFIGCLI.DBO.FRM OK " & "INNER JOIN CONFIGCLI.DBO.FRM D ON D.NOMFRM COLLATE Modern_Spanish_CI_AI = OK.NOMFRM " &
                "WHERE (OK.UFMFRM <> D.UFMFRM COLLATE Modern_Spanish_CI_AI OR OK.UFMFRM = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')")

            ' For Each took the row collection when the loop started, so reassigning DS_Conn
            ' inside the loop does not change which rows are visited.
            For Each W_Reg In DS_Conn.Tables(0).Rows
                ' Reads the full row directly from the source through Conn_Temp. Doubling single
                ' quotes keeps a name that contains an apostrophe from breaking the literal.
                DS_Conn = Datos.Sel("SELECT NOMFRM, TITFRM, FICFRM, FI1FRM," &
                                " FI2FRM, POXFRM, POYFRM, TAXFRM," &
                                " TAYFRM, TABFRM, TAAFRM, PTXFRM," &
                                " PTYFRM, TTXFRM, TTYFRM, ESTFRM," &
                                " TIPFRM, T00FRM, T01FRM, T02FRM," &
                                " T03FRM, T04FRM, T05FRM, T06FRM," &
                                " T07FRM, T08FRM, T09FRM, T10FRM," &
                                " T11FRM, T12FRM, T13FRM, T14FRM," &
                                " T15FRM, T16FRM, T17FRM, T18FRM," &
                                " T19FRM, T20FRM, AIAFRM, AFAFRM," &
                                " AIMFRM, AFMFRM, AIBFRM, AFBFRM," &
                                " IMAFRM, LISFRM, TALFRM, PLXFRM," &
                                " PLYFRM, TLXFRM, TLYFRM, SELFRM," &
                                " CONFRM, CFOFRM, TSEFRM, NSEFRM," &
                                " POSFRM, FOCFRM, PASFRM, DATFRM," &
                                " TECFRM, ABRFRM, ACIFRM, AAGFRM," &
                                " ADGFRM, FSEFRM, FOAFRM, FOMFRM," &
                                " ACLFRM, CORFRM, ACVFRM, FOBFRM," &
                                " ATAFRM, PA1FRM, PA2FRM, AVIFRM," &
                                " COLFRM, COFFRM, CLLFRM, CFLFRM," &
                                " CLSFRM, CFSFRM, FNOFRM, FTIFRM," &
                                " FTAFRM, AACFRM, AATFRM, SEUFRM," &
                                " CLTFRM, CFTFRM,UFMFRM" &
                                " FROM FRM WHERE NOMFRM = '" & Replace(W_Reg("NOMFRM") & "", "'", "''") & "'", "", Conn_Temp)
                ' A form that vanished from the source between the two queries returns no row and
                ' is skipped.
                If DS_Conn.Tables(0).Rows.Count <> 0 Then
                    Forms(IdPanta).Panta.Msg1.Text = "Actualizando FRM " & W_Reg("NOMFRM")
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    ' Mode "" with Config_ConnSql writes the row just read over the local one.
                    Datos.Graba("FRM", DS_Conn.Tables(0).Rows(0), "", Config_ConnSql)
                End If
            Next


            'RESTO DE TABLAS
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando BOT "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' BOT, LBL, LIS and TXT repeat the FRM sequence: delete orphans, insert new rows for
            ' forms not marked 'X', then re-read and rewrite changed rows.
            Sql("DELETE D FROM CONFIGCLI.DBO.BOT D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.BOT OK ON D.FRMBOT COLLATE Modern_Spanish_CI_AI = OK.FRMBOT AND D.NOMBOT COLLATE Modern_Spanish_CI_AI = OK.NOMBOT WHERE OK.FRMBOT IS NULL", "", False, True)
            ' The inner join to the source FRM is what excludes controls of forms marked 'X'.
            DS_Conn = Datos.Sel("SELECT OK." & Replace("FRMBOT, NOMBOT, TABBOT, ORDBOT," &
                " POXBOT, POYBOT, TAXBOT, TAYBOT," &
                " MAXBOT, TIPBOT, FORBOT, CARBOT," &
                " VISBOT, MODBOT, DEFBOT, ENLBOT," &
                " TXTBOT, BORBOT, IMABOT, CAMBOT," &
                " ACCBOT, ACTBOT, COLBOT, COFBOT," &
                " PASBOT, FNOBOT, FTIBOT, FTABOT," &
                " AC1BOT, ORTBOT", "BOT,", "BOT,OK.") & ",OK.UFMBOT " &
                            "FROM [sofysvirtual2.example].CONFIGCLI.DBO.BOT OK " &
                            "INNER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM FRM ON OK.FRMBOT = FRM.NOMFRM " &
                            "LEFT OUTER JOIN CONFIGCLI.DBO.BOT D ON D.FRMBOT COLLATE Modern_Spanish_CI_AI = OK.FRMBOT AND D.NOMBOT COLLATE Modern_Spanish_CI_AI = OK.NOMBOT " &
                            "WHERE D.FRMBOT IS NULL AND FRM.ESTFRM <> 'X'")
            For Each W_Reg In DS_Conn.Tables(0).Rows
                Forms(IdPanta).Panta.Msg1.Text = "Descargando BOT " & W_Reg("FRMBOT") & " " & W_Reg("NOMBOT")
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Datos.Graba("BOT", W_Reg, "A", "")
            Next

            'BOT
            DS_Conn = Datos.Sel("SELECT OK.FRMBOT, OK.NOMBOT FROM [sofysvirtual2.example].CONFIGCLI.DBO.BOT OK " &
                "INNER JOIN CONFIGCLI.DBO.BOT D ON D.FRMBOT COLLATE Modern_Spanish_CI_AI = OK.FRMBOT AND D.NOMBOT COLLATE Modern_Spanish_CI_AI = OK.NOMBOT " &
                "WHERE (OK.UFMBOT <> D.UFMBOT COLLATE Modern_Spanish_CI_AI OR OK.UFMBOT = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')")

            For Each W_Reg In DS_Conn.Tables(0).Rows
                ' Changed controls are looked up by both key columns, with quotes doubled in each.
                DS_Conn = Datos.Sel("SELECT FRMBOT, NOMBOT, TABBOT, ORDBOT," &
                                " POXBOT, POYBOT, TAXBOT, TAYBOT," &
                                " MAXBOT, TIPBOT, FORBOT, CARBOT," &
                                " VISBOT, MODBOT, DEFBOT, ENLBOT," &
                                " TXTBOT, BORBOT, IMABOT, CAMBOT," &
                                " ACCBOT, ACTBOT, COLBOT, COFBOT," &
                                " PASBOT, FNOBOT, FTIBOT, FTABOT," &
                                " AC1BOT, ORTBOT,UFMBOT" &
                                " FROM BOT WHERE FRMBOT = '" & Replace(W_Reg("FRMBOT") & "", "'", "''") & "' AND NOMBOT = '" & Replace(W_Reg("NOMBOT") & "", "'", "''") & "'", "", Conn_Temp)
                If DS_Conn.Tables(0).Rows.Count <> 0 Then
                    Forms(IdPanta).Panta.Msg1.Text = "Actualizando BOT " & W_Reg("FRMBOT")
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    Datos.Graba("BOT", DS_Conn.Tables(0).Rows(0), "", Config_ConnSql)
                End If
            Next

            'LBL
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando LBL "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' LBL rows are matched on FRMLBL and NOMLBL.
            Sql("DELETE D FROM CONFIGCLI.DBO.LBL D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.LBL OK ON D.FRMLBL COLLATE Modern_Spanish_CI_AI = OK.FRMLBL AND D.NOMLBL COLLATE Modern_Spanish_CI_AI = OK.NOMLBL WHERE OK.FRMLBL IS NULL", "", False, True)
            DS_Conn = Datos.Sel("SELECT OK." & Replace("FRMLBL, NOMLBL, TABLBL, ORDLBL, POXLBL, POYLBL," &
                                " TAXLBL, TAYLBL, MAXLBL, TIPLBL, FORLBL, CARLBL," &
                                " VISLBL, MODLBL, TXTLBL, ENLLBL, CALLBL, FONLBL," &
                                " BORLBL, AJULBL, FNOLBL, FTALBL, FTILBL, COLLBL," &
                                " COFLBL", "LBL,", "LBL,OK.") & ",OK.UFMLBL" &
                            " FROM [sofysvirtual2.example].CONFIGCLI.DBO.LBL OK " &
                            "INNER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM FRM ON OK.FRMLBL = FRM.NOMFRM " &
                            "LEFT OUTER JOIN CONFIGCLI.DBO.LBL D ON D.FRMLBL COLLATE Modern_Spanish_CI_AI = OK.FRMLBL AND D.NOMLBL COLLATE Modern_Spanish_CI_AI = OK.NOMLBL " &
                            "WHERE D.FRMLBL IS NULL AND FRM.ESTFRM <> 'X'")
            For Each W_Reg In DS_Conn.Tables(0).Rows
                Forms(IdPanta).Panta.Msg1.Text = "Descargando LBL " & W_Reg("FRMLBL") & " " & W_Reg("NOMLBL")
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Datos.Graba("LBL", W_Reg, "A", "")
            Next
            'LBL
            DS_Conn = Datos.Sel("SELECT OK.FRMLBL, OK.NOMLBL FROM [sofysvirtual2.example].CONFIGCLI.DBO.LBL OK " &
                "INNER JOIN CONFIGCLI.DBO.LBL D ON D.FRMLBL COLLATE Modern_Spanish_CI_AI = OK.FRMLBL AND D.NOMLBL COLLATE Modern_Spanish_CI_AI = OK.NOMLBL " &
                "WHERE (OK.UFMLBL <> D.UFMLBL COLLATE Modern_Spanish_CI_AI OR OK.UFMLBL = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')")

            For Each W_Reg In DS_Conn.Tables(0).Rows
                DS_Conn = Datos.Sel("SELECT FRMLBL, NOMLBL, TABLBL, ORDLBL, POXLBL, POYLBL," &
                                " TAXLBL, TAYLBL, MAXLBL, TIPLBL, FORLBL, CARLBL," &
                                " VISLBL, MODLBL, TXTLBL, ENLLBL, CALLBL, FONLBL," &
                                " BORLBL, AJULBL, FNOLBL, FTALBL, FTILBL, COLLBL," &
                                " COFLBL,UFMLBL" &
                                " FROM LBL WHERE FRMLBL = '" & Replace(W_Reg("FRMLBL") & "", "'", "''") & "' AND NOMLBL = '" & Replace(W_Reg("NOMLBL") & "", "'", "''") & "'", "", Conn_Temp)
                If DS_Conn.Tables(0).Rows.Count <> 0 Then
                    Forms(IdPanta).Panta.Msg1.Text = "Actualizando LBL " & W_Reg("FRMLBL")
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    Datos.Graba("LBL", DS_Conn.Tables(0).Rows(0), "", Config_ConnSql)
                End If
            Next

            'LIS
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando LIS "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Sql("DELETE D FROM CONFIGCLI.DBO.LIS D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.LIS OK ON D.FRMLIS COLLATE Modern_Spanish_CI_AI = OK.FRMLIS AND D.NOMLIS COLLATE Modern_Spanish_CI_AI = OK.NOMLIS WHERE OK.FRMLIS IS NULL", "", False, True)
            DS_Conn = Datos.Sel("SELECT OK." & Replace("FRMLIS, NOMLIS, FICLIS, ORDLIS," &
                " POXLIS, POYLIS, TAXLIS, TAYLIS," &
                " TABLIS, SELLIS, CONLIS, TSELIS," &
                " NSELIS, CARLIS, FSELIS, ACCLIS," &
                " FOALIS, ULTLIS, ACMLIS, CORLIS," &
                " AACLIS, ADOLIS, PA1LIS, PA2LIS," &
                " COLLIS, COFLIS, CSLLIS, CSFLIS," &
                " AAGLIS, FNOLIS, FTILIS, FTALIS," &
                " AANLIS, BORLIS, BDALIS, INSLIS," &
                " ORTLIS, CFTLIS, CLTLIS", "LIS,", "LIS,OK.") & ",OK.UFMLIS " &
                            "FROM [sofysvirtual2.example].CONFIGCLI.DBO.LIS OK " &
                            "INNER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM FRM ON OK.FRMLIS = FRM.NOMFRM " &
                            "LEFT OUTER JOIN CONFIGCLI.DBO.LIS D ON D.FRMLIS COLLATE Modern_Spanish_CI_AI = OK.FRMLIS AND D.NOMLIS COLLATE Modern_Spanish_CI_AI = OK.NOMLIS " &
                            "WHERE D.FRMLIS IS NULL AND FRM.ESTFRM <> 'X'")
            For Each W_Reg In DS_Conn.Tables(0).Rows
                Forms(IdPanta).Panta.Msg1.Text = "Descargando LIS " & W_Reg("FRMLIS") & " " & W_Reg("NOMLIS")
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Datos.Graba("LIS", W_Reg, "A", "")
            Next
            'LIS
            DS_Conn = Datos.Sel("SELECT OK.FRMLIS, OK.NOMLIS FROM [sofysvirtual2.example].CONFIGCLI.DBO.LIS OK " &
               "INNER JOIN CONFIGCLI.DBO.LIS D ON D.FRMLIS COLLATE Modern_Spanish_CI_AI = OK.FRMLIS AND D.NOMLIS COLLATE Modern_Spanish_CI_AI = OK.NOMLIS " &
               "WHERE (OK.UFMLIS <> D.UFMLIS COLLATE Modern_Spanish_CI_AI OR OK.UFMLIS = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')")

            For Each W_Reg In DS_Conn.Tables(0).Rows
                DS_Conn = Datos.Sel("SELECT FRMLIS, NOMLIS, FICLIS, ORDLIS," &
                            " POXLIS, POYLIS, TAXLIS, TAYLIS," &
                            " TABLIS, SELLIS, CONLIS, TSELIS," &
                            " NSELIS, CARLIS, FSELIS, ACCLIS," &
                            " FOALIS, ULTLIS, ACMLIS, CORLIS," &
                            " AACLIS, ADOLIS, PA1LIS, PA2LIS," &
                            " COLLIS, COFLIS, CSLLIS, CSFLIS," &
                            " AAGLIS, FNOLIS, FTILIS, FTALIS," &
                            " AANLIS, BORLIS, BDALIS, INSLIS," &
                            " ORTLIS, CFTLIS, CLTLIS,UFMLIS" &
                            " FROM LIS WHERE FRMLIS = '" & Replace(W_Reg("FRMLIS") & "", "'", "''") & "' AND NOMLIS = '" & Replace(W_Reg("NOMLIS") & "", "'", "''") & "'", "", Conn_Temp)
                If DS_Conn.Tables(0).Rows.Count <> 0 Then
                    Forms(IdPanta).Panta.Msg1.Text = "Actualizando LIS " & W_Reg("FRMLIS")
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    Datos.Graba("LIS", DS_Conn.Tables(0).Rows(0), "", Config_ConnSql)
                End If
            Next

            'TXT
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando TXT "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Sql("DELETE D FROM CONFIGCLI.DBO.TXT D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.TXT OK ON D.FRMTXT COLLATE Modern_Spanish_CI_AI = OK.FRMTXT AND D.NOMTXT COLLATE Modern_Spanish_CI_AI = OK.NOMTXT WHERE OK.FRMTXT IS NULL", "", False, True)
            DS_Conn = Datos.Sel("SELECT OK." & Replace("FRMTXT, NOMTXT, TABTXT, ORDTXT," &
                " TXTTXT, POXTXT, POYTXT, TAXTXT," &
                " TAYTXT, MAXTXT, TIPTXT, FORTXT," &
                " CARTXT, VISTXT, DEFTXT, EN1TXT," &
                " EN2TXT, EN3TXT, EN4TXT, CALTXT," &
                " MIVTXT, MAVTXT, OPTTXT, OBLTXT," &
                " ACTTXT, BORTXT, FNOTXT, FTATXT," &
                " FTITXT, WI1TXT, WI2TXT, ACATXT," &
                " ACMTXT, ACETXT, ACDTXT, LISTXT," &
                " COLTXT, CLETXT, COFTXT, CLDTXT," &
                " CFDTXT, ANTTXT, SIGTXT, REPTXT," &
                " BUSTXT, CONTXT, ORTTXT", "TXT,", "TXT,OK.") & ",OK.UFMTXT" &
                " FROM [sofysvirtual2.example].CONFIGCLI.DBO.TXT OK " &
                            "INNER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM FRM ON OK.FRMTXT = FRM.NOMFRM " &
                            "LEFT OUTER JOIN CONFIGCLI.DBO.TXT D ON D.FRMTXT COLLATE Modern_Spanish_CI_AI = OK.FRMTXT AND D.NOMTXT COLLATE Modern_Spanish_CI_AI = OK.NOMTXT " &
                            "WHERE D.FRMTXT IS NULL AND FRM.ESTFRM <> 'X'")
            For Each W_Reg In DS_Conn.Tables(0).Rows
                Forms(IdPanta).Panta.Msg1.Text = "Descargando TXT " & W_Reg("FRMTXT") & " " & W_Reg("NOMTXT")
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Datos.Graba("TXT", W_Reg, "A", "")
            Next
            'TXT
            DS_Conn = Datos.Sel("SELECT OK.FRMTXT, OK.NOMTXT FROM [sofysvirtual2.example].CONFIGCLI.DBO.TXT OK " &
               "INNER JOIN CONFIGCLI.DBO.TXT D ON D.FRMTXT COLLATE Modern_Spanish_CI_AI = OK.FRMTXT AND D.NOMTXT COLLATE Modern_Spanish_CI_AI = OK.NOMTXT " &
               "WHERE (OK.UFMTXT <> D.UFMTXT COLLATE Modern_Spanish_CI_AI OR OK.UFMTXT = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')")

            For Each W_Reg In DS_Conn.Tables(0).Rows
                DS_Conn = Datos.Sel("SELECT FRMTXT, NOMTXT, TABTXT, ORDTXT," &
                                " TXTTXT, POXTXT, POYTXT, TAXTXT," &
                                " TAYTXT, MAXTXT, TIPTXT, FORTXT," &
                                " CARTXT, VISTXT, DEFTXT, EN1TXT," &
                                " EN2TXT, EN3TXT, EN4TXT, CALTXT," &
                                " MIVTXT, MAVTXT, OPTTXT, OBLTXT," &
                                " ACTTXT, BORTXT, FNOTXT, FTATXT," &
                                " FTITXT, WI1TXT, WI2TXT, ACATXT," &
                                " ACMTXT, ACETXT, ACDTXT, LISTXT," &
                                " COLTXT, CLETXT, COFTXT, CLDTXT," &
                                " CFDTXT, ANTTXT, SIGTXT, REPTXT," &
                                " BUSTXT, CONTXT, ORTTXT,UFMTXT" &
                                " FROM TXT WHERE FRMTXT = '" & Replace(W_Reg("FRMTXT") & "", "'", "''") & "' AND NOMTXT = '" & Replace(W_Reg("NOMTXT") & "", "'", "''") & "'", "", Conn_Temp)
                If DS_Conn.Tables(0).Rows.Count <> 0 Then
                    Forms(IdPanta).Panta.Msg1.Text = "Actualizando TXT " & W_Reg("FRMTXT")
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    Datos.Graba("TXT", DS_Conn.Tables(0).Rows(0), "", Config_ConnSql)
                End If
            Next

            'BOTID
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando CUA "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' CUA and GRA are synced with set-based statements over the linked server instead of
            ' row-by-row writes.
            Sql("DELETE D FROM CONFIGCLI.DBO.CUA D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.CUA OK ON D.FRMCUA COLLATE Modern_Spanish_CI_AI = OK.FRMCUA AND D.NOMCUA COLLATE Modern_Spanish_CI_AI = OK.NOMCUA WHERE OK.FRMCUA IS NULL", "", False, True)
            ' Columns are listed explicitly on both sides, so the insert does not depend on the
            ' two tables having the same column order.
            Sql("INSERT INTO CONFIGCLI.DBO.CUA " &
                "(ACTCUA, CARCUA, FNOCUA, FRMCUA," &
                " FTACUA, FTICUA, NOMCUA, O01CUA," &
                " O02CUA, O03CUA, O04CUA, O05CUA," &
                " O06CUA, O07CUA, O08CUA, O09CUA," &
                " O10CUA, POXCUA, POYCUA, TABCUA," &
                " TAXCUA, TAYCUA, TXTCUA, UFMCUA," &
                " VISCUA)" &
                " SELECT OK.ACTCUA, OK.CARCUA, OK.FNOCUA, OK.FRMCUA," &
                " OK.FTACUA, OK.FTICUA, OK.NOMCUA, OK.O01CUA," &
                " OK.O02CUA, OK.O03CUA, OK.O04CUA, OK.O05CUA," &
                " OK.O06CUA, OK.O07CUA, OK.O08CUA, OK.O09CUA," &
                " OK.O10CUA, OK.POXCUA, OK.POYCUA, OK.TABCUA," &
                " OK.TAXCUA, OK.TAYCUA, OK.TXTCUA, OK.UFMCUA," &
                " OK.VISCUA" &
                " FROM [sofysvirtual2.example].CONFIGCLI.DBO.CUA OK" &
                " INNER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM FRM ON OK.FRMCUA = FRM.NOMFRM" &
                " LEFT OUTER JOIN CONFIGCLI.DBO.CUA D ON D.FRMCUA COLLATE Modern_Spanish_CI_AI = OK.FRMCUA AND D.NOMCUA COLLATE Modern_Spanish_CI_AI = OK.NOMCUA" &
                " WHERE D.FRMCUA IS NULL AND FRM.ESTFRM <> 'X'", "", False, True)
            'BOTID
            Sql("UPDATE CONFIGCLI.DBO.CUA SET ACTCUA=OK.ACTCUA, CARCUA=OK.CARCUA, FNOCUA=OK.FNOCUA, " &
     "FTACUA=OK.FTACUA, FTICUA=OK.FTICUA, O01CUA=OK.O01CUA, O02CUA=OK.O02CUA, O03CUA=OK.O03CUA, O04CUA=OK.O04CUA, " &
     "O05CUA=OK.O05CUA, O06CUA=OK.O06CUA, O07CUA=OK.O07CUA, O08CUA=OK.O08CUA, O09CUA=OK.O09CUA, O10CUA=OK.O10CUA, " &
     "POXCUA=OK.POXCUA, POYCUA=OK.POYCUA, TABCUA=OK.TABCUA, TAXCUA=OK.TAXCUA, TAYCUA=OK.TAYCUA, TXTCUA=OK.TXTCUA, " &
     "UFMCUA=OK.UFMCUA, VISCUA=OK.VISCUA " &
     "FROM [sofysvirtual2.example].CONFIGCLI.DBO.CUA OK INNER JOIN CONFIGCLI.DBO.CUA D ON D.FRMCUA COLLATE Modern_Spanish_CI_AI = OK.FRMCUA AND D.NOMCUA COLLATE Modern_Spanish_CI_AI = OK.NOMCUA " &
     "WHERE (OK.UFMCUA <> D.UFMCUA COLLATE Modern_Spanish_CI_AI OR OK.UFMCUA = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')", "", False, True)

            'CUADROS
            Forms(IdPanta).Panta.Msg1.Text = "Actualizando GRA "
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' LINGRA is compared without COLLATE; only the form name gets the collation override.
            Sql("DELETE D FROM CONFIGCLI.DBO.GRA D LEFT OUTER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.GRA OK ON D.FRMGRA COLLATE Modern_Spanish_CI_AI = OK.FRMGRA AND D.LINGRA = OK.LINGRA WHERE OK.FRMGRA IS NULL", "", False, True)
            Sql("INSERT INTO CONFIGCLI.DBO.GRA" &
                " (ANCGRA, CARGRA, COLGRA, CORGRA," &
                " FRMGRA, GRAGRA, IMAGRA, LINGRA," &
                " OBSGRA, TABGRA, UFMGRA)" &
                " SELECT OK.ANCGRA, OK.CARGRA, OK.COLGRA, OK.CORGRA," &
                " OK.FRMGRA, OK.GRAGRA, OK.IMAGRA, OK.LINGRA," &
                " OK.OBSGRA, OK.TABGRA, OK.UFMGRA" &
                " FROM [sofysvirtual2.example].CONFIGCLI.DBO.GRA OK" &
                " INNER JOIN [sofysvirtual2.example].CONFIGCLI.DBO.FRM FRM ON OK.FRMGRA = FRM.NOMFRM" &
                " LEFT OUTER JOIN CONFIGCLI.DBO.GRA D ON D.FRMGRA COLLATE Modern_Spanish_CI_AI = OK.FRMGRA AND D.LINGRA = OK.LINGRA" &
                " WHERE D.FRMGRA IS NULL AND FRM.ESTFRM <> 'X'", "", False, True)
            'CUADROS
            Sql("UPDATE CONFIGCLI.DBO.GRA SET ANCGRA=OK.ANCGRA, CARGRA=OK.CARGRA, " &
                "COLGRA=OK.COLGRA, CORGRA=OK.CORGRA, GRAGRA=OK.GRAGRA, IMAGRA=OK.IMAGRA, " &
                "OBSGRA=OK.OBSGRA, TABGRA=OK.TABGRA, UFMGRA=OK.UFMGRA " &
                "FROM [sofysvirtual2.example].CONFIGCLI.DBO.GRA OK INNER JOIN CONFIGCLI.DBO.GRA D ON D.FRMGRA COLLATE Modern_Spanish_CI_AI = OK.FRMGRA AND D.LINGRA = OK.LINGRA " &
                "WHERE (OK.UFMGRA <> D.UFMGRA COLLATE Modern_Spanish_CI_AI OR OK.UFMGRA = '" & Comun_Publico.formato(VersionServidor, "yyyymmdd") & "')", "", False, True)

            Forms(IdPanta).Panta.Boton("HER-SAL").Enabled = True

        End If

        ' The FTP part runs for every installation, whether or not the table sync ran.
        If Abre_Internet() = False Then Exit Sub

        strServerName = "ftp.braletro.example"
        strUserName = "jalmera@braletro.example"
        strPassword = "<FTP_PASSWORD>"

        FtpBraletro.ConectaFtp(strServerName, strUserName, strPassword, Conexion_Abierta, True)

        ' The update batch is always fetched again from /varios; later downloads overwrite its
        ' error flag.
        FtpBraletro.Get_Fic("servact7.bat", Comun_Publico.Glo_PathSinEmp & "zact7\servact7.bat", "ftp.braletro.example", "/varios", FtpError)

        'Actualizar WSOFYS por ftp.
        'C:\ZACT7\WSOFYS-7.ARJ

        'wsofys-7/*.* es .arj en el ftp
        'zact7/wsofys-7/*.* es .arj en el pc
        If Comun_Publico.Existe_fic(Comun_Publico.WsofysPath & "\cynonia.exe.config") = False Then
            ' The program's .config file is fetched only when missing, so an existing file is left
            ' as it is.
            FtpBraletro.Get_Fic("cynonia.exe.config", Comun_Publico.WsofysPath & "\cynonia.exe.config", "ftp.braletro.example", "/varios", FtpError)
        End If
        ' With Config_Sql set, the executable comes from CONFIGCLI at the end, so the archive
        ' downloads and extractions are skipped.
        If Config_Sql = True Then
        Else
            ' Each archive is required; a failed download ends the update at once.
            FtpBraletro.Get_Fic("CONFIG.ARJ", Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\config.arj", "ftp.braletro.example", "/wsofys-7", FtpError)
            If FtpError Then
                Exit Sub
            End If
            FtpBraletro.Get_Fic("CYNONIA.ARJ", Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\cynonia.arj", "ftp.braletro.example", "/wsofys-7", FtpError)
            If FtpError Then
                Exit Sub
            End If
            FtpBraletro.Get_Fic("WSOFYS-7.ARJ", Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\wsofys-7.arj", "ftp.braletro.example", "/wsofys-7", FtpError)
            If FtpError Then
                Exit Sub
            End If
            If Todo = True Then

                ' SQL Server installations download the two report folders file by file; other
                ' installations get the A7-RPT.ARJ archive instead.
                If Comun_Publico.SqlServer Then
                    If Comun_Publico.Existe_dir(Comun_Publico.AppDrive & "\BRALETRO-10") = False Then FileSystem.MkDir(Comun_Publico.AppDrive & "\BRALETRO-10")
                    n = 0
                    Dim objectitem As Object
                    ' True reuses the open session and False keeps it open. Existe_nueva serves as
                    ' the error flag for the listing and the downloads.
                    W_Lista = ftp_dir(True, "/instalacion/BRALETRO-10", "ftp.braletro.example", False, Existe_nueva)
                    If W_Lista IsNot Nothing Then
                        For Each objectitem In W_Lista
                            n += 1
                            Forms(IdPanta).Panta.Msg1.Text = "Descargando " & n & " / " & W_Lista.Count & " en " & Comun_Publico.AppDrive & "\BRALETRO-10\" & objectitem
                            System.Windows.Forms.Application.DoEvents()
                            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                            ' False keeps the remote names and folder in their listed case; local
                            ' files are overwritten.
                            FtpBraletro.Get_Fic(objectitem, Comun_Publico.AppDrive & "\BRALETRO-10\" & objectitem, "ftp.braletro.example", "/instalacion/BRALETRO-10", Existe_nueva, False)
                            ' The first failed download stops the rest of that folder.
                            If Existe_nueva Then
                                Exit For
                            End If
                        Next
                    End If

                    If Comun_Publico.Existe_dir(Comun_Publico.AppDrive & "\BRALETRO-S7") = False Then FileSystem.MkDir(Comun_Publico.AppDrive & "\BRALETRO-S7")
                    n = 0
                    W_Lista = ftp_dir(True, "/instalacion/BRALETRO-S7", "ftp.braletro.example", False, Existe_nueva)
                    If W_Lista IsNot Nothing Then
                        For Each objectitem In W_Lista
                            n += 1
                            Forms(IdPanta).Panta.Msg1.Text = "Descargando " & n & " / " & W_Lista.Count & " en " & Comun_Publico.AppDrive & "\BRALETRO-S7\" & objectitem
                            System.Windows.Forms.Application.DoEvents()
                            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                            FtpBraletro.Get_Fic(objectitem, Comun_Publico.AppDrive & "\BRALETRO-S7\" & objectitem, "ftp.braletro.example", "/instalacion/BRALETRO-S7", Existe_nueva, False)
                            If Existe_nueva Then
                                Exit For
                            End If
                        Next
                    End If
                    ' Removes the report and help folders under zact7; errors from missing folders
                    ' are ignored.
                    On Error Resume Next
                    FileSystem.Kill(Comun_Publico.Glo_PathSinEmp & "zact7\braletro-s7\*.*")
                    FileSystem.RmDir(Comun_Publico.Glo_PathSinEmp & "zact7\braletro-s7")
                    FileSystem.Kill(Comun_Publico.Glo_PathSinEmp & "zact7\braletro-10\*.*")
                    FileSystem.RmDir(Comun_Publico.Glo_PathSinEmp & "zact7\braletro-10")

                    FileSystem.Kill(Comun_Publico.Glo_PathSinEmp & "zact7\ayuda-7\*.*")
                    FileSystem.RmDir(Comun_Publico.Glo_PathSinEmp & "zact7\ayuda-7")
                    On Error GoTo 0
                Else
                    FtpBraletro.Get_Fic("A7-RPT.ARJ", Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\a7-rpt.arj", "ftp.braletro.example", "/wsofys-7", FtpError)

                End If
            End If

            ' When BALPC is DIBAL and the original program path contains DIBALTESTAJUSTE, the
            ' batch gains a line that also copies the updated executable into that folder.
            If Comun_Publico.Par("BALPC") = "DIBAL" And InStr(UCase(Comun_Publico.WsofysPathOriginal), "DIBALTESTAJUSTE") > 0 Then
                'Hay que crear los activadores para Windows 10
                FileOpen(1, Comun_Publico.Glo_PathSinEmp & "zact7\servact7.bat", OpenMode.Append)
                PrintLine(1, "") 'Salto de linea
                PrintLine(1, "rem Actualizar programa de C:\SW1100\DibalTestAjuste")
                PrintLine(1, "copy c:\wsofys-7\cynonia.exe c:\sw1100\DibalTestAjuste")
                FileClose(1)
            End If


            ' The three status images are fetched only when ROJO.GIF is missing.
            If Comun_Publico.Existe_fic(Comun_Publico.AppDrive & "\WSOFYS-7\ROJO.GIF") = False Then
                FtpBraletro.Get_Fic("rojo.gif", Comun_Publico.AppDrive & "\WSOFYS-7\ROJO.GIF", "ftp.braletro.example", "/varios", FtpError)
                FtpBraletro.Get_Fic("verde.gif", Comun_Publico.AppDrive & "\WSOFYS-7\VERDE.GIF", "ftp.braletro.example", "/varios", FtpError)
                FtpBraletro.Get_Fic("amarillo.gif", Comun_Publico.AppDrive & "\WSOFYS-7\AMARILLO.GIF", "ftp.braletro.example", "/varios", FtpError)
            End If

            ' Wait True makes each extraction finish before the next starts, and -y answers ARJ's
            ' prompts so files are overwritten.
            Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ E " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\config.arj " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7 -y", AppWinStyle.MaximizedFocus, True)
            Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ E " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\cynonia.arj " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7 -y", AppWinStyle.MaximizedFocus, True)
            If Todo = True Then   'Si ha acudido al apartado de "más ficheros" querrá un proceso total. 20150609
                Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ E " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\wsofys-7.arj " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7 -y", AppWinStyle.MaximizedFocus, True)
                If Comun_Publico.SqlServer = False Then
                    Shell(Comun_Publico.AppDrive & "\WSOFYS-7\ARJ E " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7\a7-rpt.arj " & Comun_Publico.Glo_PathSinEmp & "zact7\wsofys-7 -y", AppWinStyle.MaximizedFocus, True)
                End If
            End If
        End If

        ' Usage reporting is skipped on development machines.
        If Comun_Publico.Glo_Desarrollo = False And Comun_Publico.Glo_DesarrolloBraletro = False Then
            ' Installations with PORTA set to S update their PC record through
            ' Version7.Actualiza_Pto instead of uploading a report.
            If Comun_Publico.Par("PORTA") <> "S" And (Comun_Publico.Glo_Desarrollo = False And Comun_Publico.Glo_DesarrolloBraletro = False) Then
                Dim LineaPto As String
                ' DESCARGA.TXT is rebuilt from scratch and uploaded to /descargas under a name
                ' derived from the date, the time and the source label.
                FileOpen(1, Comun_Publico.AppDrive & "\WSOFYS-7\DESCARGA.TXT", OpenMode.Output)
                PrintLine(1, "Fecha actualización :" & VersionServidor & " a las " & Comun_Publico.formato(Hora(), "00.00"))
                PrintLine(1, "")
                PrintLine(1, "PC (que actualiza) :" & System.Environment.MachineName)
                PrintLine(1, "")
                PrintLine(1, "USUARIO (que actualiza) :" & Comun_Publico.Glo_Usu)
                PrintLine(1, "")
                PrintLine(1, Comun_Publico.Glo_Empresa)
                PrintLine(1, "")
                PrintLine(1, "*** Pc's activados e Indicadores de uso hasta hoy ACTIVOS ***")
                Pto_Activo = ""
                ' When Glo_Path contains the given literal, the PTOS tables of the listed
                ' databases are merged into one row per PC name with first and last use dates,
                ' labelled AGRICULTURAS. Every merged row has ACTPTOS 'S'.
                If InStr(Glo_Path, "LORDATEC,ZALMETRO,LORDATEC,OBDAREX,CALRITRA,MINEMEX,GARDATIX,CANTARO,OBTATRA,SYMEVIK,DEHESA,ZALLEVEL,IXLALOR,NORRAVEX,OBLETEC,EVVONO,WELRONO,DRANEVEL,WELNETOR,TELVOVEX,GALSANIA,BRISALIN,DALDELIX,ZENRAVIK,PANTEON,BRIRINOR,DORLETOR,SELRALOR,TALNELIA,FENRIZA,RIURAU,DALMEFEN,LANRARA,BRARIDOR,DALSALOR,PRIRIBEX,LANTARIX,TELLAZA,VERDALES") > 0 Then
                    DS_Conn = Sel("SELECT MAX('') AS OBSPTOS, MAX(0) AS NUMPTOS, MAX('') AS CLVPTOS, MAX(0) AS HOUPTOS, MAX('S') AS ACTPTOS, MIN(FEUPTOS) AS FEIPTOS, MAX(FEUPTOS) AS FEUPTOS, NPCPTOS, MAX(NPCPTOS) AS USUPTOS " &
                        "FROM ( SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM LORDATEC..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM ZALMETRO..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM LORDATEC..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM OBDAREX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM CALRITRA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM MINEMEX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM GARDATIX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM CANTARO..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM OBTATRA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM SYMEVIK..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM DEHESA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM ZALLEVEL..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM IXLALOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM NORRAVEX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM OBLETEC..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM EVVONO..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM WELRONO..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM DRANEVEL..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM WELNETOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM TELVOVEX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM GALSANIA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM BRISALIN..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM DALDELIX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM ZENRAVIK..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM PANTEON..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM BRIRINOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM DORLETOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM SELRALOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM TALNELIA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM FENRIZA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM RIURAU..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM DALMEFEN..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM LANRARA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM BRARIDOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM DALSALOR..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM PRIRIBEX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM LANTARIX..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM TELLAZA..PTOS WHERE ACTPTOS = 'S' " &
                        " UNION ALL SELECT FEUPTOS, NPCPTOS, CLVPTOS FROM VERDALES..PTOS WHERE ACTPTOS = 'S' " &
                        " ) X " &
                        "GROUP BY NPCPTOS ORDER BY 1 DESC ")
                    Pto_Activo = "AGRICULTURAS"
                End If
                ' Otherwise the local PTOS table is read, newest use first, and labelled with
                ' Glo_EmpDir.
                If Pto_Activo = "" Then
                    DS_Conn = Sel("SELECT ACTPTOS, NPCPTOS, FEIPTOS, FEUPTOS, HOUPTOS, USUPTOS, OBSPTOS, CLVPTOS, NUMPTOS FROM PTOS ORDER BY FEUPTOS DESC, HOUPTOS DESC")
                    Pto_Activo = Glo_EmpDir
                End If
                ' Active PCs are written first, one line each.
                For Each dr In DS_Conn.Tables(0).Rows
                    If dr("ACTPTOS") = "S" Then
                        ' The bracketed PC name plus padding fills 20 characters before the key,
                        ' and the access count is formatted to five digits.
                        LineaPto = "Pc:(" & Cadena(dr("NPCPTOS")) & ")" & Space(20 - Len(Cadena(dr("NPCPTOS")))) & dr("CLVPTOS") & Chr(9) & "Activado: " & formato(dr("FEIPTOS"), "dd/mm/yyyy") & Chr(9) & "Accesos: " & formato(Str(dr("NUMPTOS")), "00000") & Chr(9) & "Último: " & Cadena(dr("USUPTOS")) & " ( " & formato(dr("FEUPTOS"), "dd/mm/yyyy") & " - " & mk_edit("2", dr("HOUPTOS")) & " )" & Chr(9) & "Datos: " & Cadena(dr("OBSPTOS"))
                        PrintLine(1, LineaPto)
                    End If

                Next
                ' DataTable.Select returns an array, and UBound of an empty array is -1. The
                ' inactive section is therefore written only when some row has ACTPTOS 'N', which
                ' the merged query never produces.
                If UBound(DS_Conn.Tables(0).Select("ACTPTOS='N'")) <> -1 Then
                    PrintLine(1, "")
                    PrintLine(1, "")
                    PrintLine(1, "*** Puestos INACTIVOS ***")
                    For Each dr In DS_Conn.Tables(0).Rows
                        If dr("ACTPTOS") = "N" Then
                            LineaPto = "Pc:(" & Cadena(dr("NPCPTOS")) & ")" & Space(20 - Len(Cadena(dr("NPCPTOS")))) & dr("CLVPTOS") & Chr(9) & "Activado: " & formato(dr("FEIPTOS"), "dd/mm/yyyy") & Chr(9) & "Accesos: " & formato(Str(dr("NUMPTOS")), "00000") & Chr(9) & "Último: " & Cadena(dr("USUPTOS")) & " ( " & formato(dr("FEUPTOS"), "dd/mm/yyyy") & " - " & mk_edit("2", dr("HOUPTOS")) & " )" & Chr(9) & "Datos: " & Cadena(dr("OBSPTOS"))
                            PrintLine(1, LineaPto)
                        End If
                    Next
                    PrintLine(1, "")
                End If
                FileClose(1)
                Dim Fecha_Enviar As String
                ' The remote report name joins the yyyymmdd date, the formatted time and the
                ' label, then drops spaces, dots, commas, colons and slashes. If the time formats
                ' as 14.30 and the label is AGRICULTURAS, the name is the eight date digits
                ' followed by 1430AGRICULTURAS.
                Fecha_Enviar = formato(VersionServidor, "yyyymmdd") & formato(Hora(), "00.00") & Pto_Activo
                Fecha_Enviar = Replace(Fecha_Enviar, " ", "")
                Fecha_Enviar = Replace(Fecha_Enviar, ".", "")
                Fecha_Enviar = Replace(Fecha_Enviar, ",", "")
                Fecha_Enviar = Replace(Fecha_Enviar, ":", "")
                Fecha_Enviar = Replace(Fecha_Enviar, "/", "")
                ' Existe_nueva is reused as the upload error flag and is not read afterwards.
                FtpBraletro.Put_Fic(Comun_Publico.AppDrive & "\WSOFYS-7\DESCARGA.TXT", Fecha_Enviar, "ftp.braletro.example", "/descargas", Existe_nueva)
            Else
                Version7.Actualiza_Pto(Datos.Genera_Cnn(Comun_Publico.Par("SERVIDOR")))
            End If
        End If

        ' ULTDESC.TXT records the update date and time of the last download.
        FileOpen(1, Comun_Publico.Glo_PathSinEmp & "zact7\ULTDESC.TXT", OpenMode.Output)
        PrintLine(1, VersionServidor & "  " & Comun_Publico.Hora())
        FileClose(1)

        ' Fetches the batch again if the earlier download did not leave it in place.
        If Comun_Publico.Existe_fic(Comun_Publico.Glo_PathSinEmp & "zact7\servact7.bat") = False Then
            FtpBraletro.Get_Fic("SERVACT7.BAT", Comun_Publico.Glo_PathSinEmp & "zact7\servact7.bat", "ftp.braletro.example", "/varios", FtpError)
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Arrow

        ' The FTP session ends here; the remaining downloads go through
        ' Datos.Descargar_Ficheros_CONFIGCLI.
        FtpBraletro.Desconecta()
        If Todo = True Then
            'Hacemos que todos se descargen los ficheros en estas carpetas.
            Datos.Descargar_Ficheros_CONFIGCLI("%", "XTODOS", "BRALETRO-10", "", IdPanta)
            Datos.Descargar_Ficheros_CONFIGCLI("%", "XTODOS", "BRALETRO-S7", "", IdPanta)
        End If

        'Descargamos el nuevo jalmera
        If Config_Sql = True Then

            ' Downloads the executable through CONFIGCLI; the batch below expects it as
            ' cynonia.exeok next to the running program.
            Datos.Descargar_Ficheros_CONFIGCLI("cynonia.exe", "XTODOS", "", "", IdPanta)

            ' The QR code library is fetched only when missing.
            If Comun_Publico.Existe_fic(Comun_Publico.WsofysPath & "\Gma.QrCodeNet.Encoding.dll") = False Then 'Nueva dll para los códigos QR 20191022
                Datos.Descargar_Ficheros_CONFIGCLI("Gma.QrCodeNet.Encoding.dll", "XTODOS", "", Comun_Publico.WsofysPath & "\Gma.QrCodeNet.Encoding.dll", IdPanta)
            End If

            ' A running executable cannot be overwritten, so this batch replaces it after the
            ' program ends. It copies cynonia.exeok over cynonia.exe and into ZACT7\WSOFYS-7,
            ' deletes the .exeok file, starts the program again and deletes itself.
            FileOpen(1, Comun_Publico.WsofysPath & "\ACTEXEOK.BAT", OpenMode.Output)
            PrintLine(1, "echo off")
            PrintLine(1, "cls")
            PrintLine(1, "rem Realizar ping para generar una pausa y dar tiempo a que finalice el exe")
            PrintLine(1, "echo Actualizando Jalmera 12. Espere...")
            ' Two pings with output sent to nul act as a short delay, so this process can exit
            ' before the copy.
            PrintLine(1, "ping www.braletro.example 1>nul 2>nul")
            PrintLine(1, "ping www.braletro.example 1>nul 2>nul")
            PrintLine(1, "copy " & Comun_Publico.WsofysPath & "\cynonia.exeok " & Comun_Publico.WsofysPath & "\cynonia.exe")
            PrintLine(1, "copy " & Comun_Publico.WsofysPath & "\cynonia.exeok " & Comun_Publico.Glo_PathSinEmp & "ZACT7\WSOFYS-7\cynonia.EXE")
            PrintLine(1, "del " & Comun_Publico.WsofysPath & "\cynonia.exeok")
            PrintLine(1, "start " & Comun_Publico.WsofysPath & "\cynonia.exe")
            PrintLine(1, "del " & Comun_Publico.WsofysPath & "\ACTEXEOK.BAT")
            FileClose(1)
            MsgBox("*** COMUNICACIÓN FINALIZADA ***" & vbCrLf & vbCrLf & "SE CERRARÁ JALMERA AHORA PARA ACTUALIZAR EL PROGRAMA" & vbCrLf)
            ' Shell returns without waiting, and End then terminates this process so the batch can
            ' overwrite its executable.
            Shell(Comun_Publico.WsofysPath & "\ACTEXEOK.BAT", AppWinStyle.MaximizedFocus)
            End
        Else 'No es instalación sql server
            ' DirFile still names ZACT7.ANT; the current executable, MDB and batch are copied
            ' there when it holds no executable yet.
            If Comun_Publico.Existe_fic(DirFile & "\WSOFYS-7\CYNONIA.EXE") = False Then
                Shell("XCOPY " & Comun_Publico.AppDrive & "\WSOFYS-7\CYNONIA.EXE" & " " & DirFile & "\wsofys-7 /SY")
                Shell("XCOPY " & Comun_Publico.AppDrive & "\WSOFYS-7\CONFIG.MDB" & " " & DirFile & "\wsofys-7 /SY")
                Shell("XCOPY " & Comun_Publico.Glo_PathSinEmp & "ZACT7\servact7.bat" & " " & DirFile & " /SY")
            End If

            If Existe_dir(Comun_Publico.AppDrive & "\BRALETRO-S7") = False Then
                FileSystem.MkDir(Comun_Publico.AppDrive & "\BRALETRO-S7")
            End If
            ' Non-SQL installations finish by telling the user to close the program and run
            ' servact7.bat, followed by the list of archived update folders.
            MsgBox("*** COMUNICACIÓN FINALIZADA ***" & vbCrLf & vbCrLf & "1.- SALGA AHORA DE JALMERA" & vbCrLf & "2.- HAGA DOBLECLICK EN " & UCase(Comun_Publico.Glo_PathSinEmp & "zact7\servact7.bat") & vbCrLf & vbCrLf &
                   "                          Informe a los demás usuarios para que actualice su aplicación." & vbCrLf & vbCrLf &
                   Cajamensaje)
        End If

    End Sub

    ''' <summary>
    ''' Opens the WinINet session into hOpen and returns whether it succeeded; Avisa False
    ''' suppresses the error message.
    ''' </summary>
    Public Function Abre_Internet(Optional ByVal Avisa As Boolean = True) As Boolean

        Dim dError As Integer
        Dim Mensaje As String
        Dim ShareProgramName As String

        ShareProgramName = "vb wininet"
        ' The returned handle is shared by every later ConectaFtp until another call replaces it.
        hOpen = InternetOpen(ShareProgramName, 1, vbNullString, vbNullString, 0) 'INTERNET_OPEN_TYPE_DIRECT
        If hOpen = 0 Then
            If Avisa Then
                ' Err.LastDllError holds the Windows error code of the failed API call.
                dError = Err.LastDllError
                Mensaje = "InternetOpen"
                ErrorOut(dError, Mensaje, "No tiene acceso a internet")
            End If
            Abre_Internet = False
            Exit Function
        End If
        Abre_Internet = True
    End Function


    ''' <summary>
    ''' Connects hConnection to an FTP server using the session in hOpen and reports the outcome in
    ''' Conexion_Abierta. It returns True without connecting when a session is already active,
    ''' whatever server and user it was opened for, and also when hOpen is 0. Mensaje controls
    ''' whether a failure is shown.
    ''' </summary>
    Public Sub ConectaFtp(ByRef servidor As String, ByRef usuario As String, ByRef password As String, ByRef Conexion_Abierta As Boolean, ByVal Mensaje As Boolean)

        Dim nService, nFlags As Integer
        Conexion_Abierta = False
        If bActiveSession Or hOpen = 0 Then
            Conexion_Abierta = True
            Exit Sub
        End If
        ' An empty server name shows a message and leaves Conexion_Abierta False.
        If servidor = "" Then
            MsgBox("Please enter a server name!")
            Exit Sub
        End If
        ' Passive mode has the client open the data connections.
        nFlags = &H8000000 'INTERNET_FLAG_PASSIVE
        ' Port 0 lets WinINet use the standard FTP port. The checks below pick other ports for one
        ' user/password pair, for two fixed server addresses and for one named host when not
        ' running as a task.
        nService = 0
        If usuario = "tv" And password = "tv" Then
            nService = 2121
        End If
        If servidor = "203.0.113.10" Then
            nService = 2500
        End If
        If servidor = "203.0.113.11" Then
            nService = 221
        End If
        If servidor = "ftp-cliente.example" And Comun_Publico.Ejecutando_Tarea = False Then
            nService = 222
        End If
        hConnection = InternetConnect(hOpen, servidor, nService, usuario, password, INTERNET_SERVICE_FTP, nFlags, 0)
        ' On failure, any password other than the account's main one is reported as an error,
        ' while the main one gets a single retry below.
        If hConnection = 0 Then
            Dim lError As Integer
            '¡CONTRASEÑA INCORRECTA, REVISAR LO DE MESÑES PAR / IMPAR!'
            If password <> "<FTP_PASSWORD>" Then
                Conexion_Abierta = False
                bActiveSession = False
                If Mensaje Then
                    lError = Err.LastDllError
                    ErrorOut(lError, "InternetConnect", "Conexión a ftp errónea")
                End If
            Else
                ' The retry password is derived from the current year and month, with the month
                ' term handled differently in odd and even months.
                Dim PasswordCalculada As String
                Dim bImpares As Boolean = Comun_Publico.Impar(System.DateTime.Today.Month)
                If bImpares Then
                    PasswordCalculada = "calculado" & (System.DateTime.Today.Year - 2000) * 9 - System.DateTime.Today.Month * 9
                Else
                    PasswordCalculada = "calculado" & (System.DateTime.Today.Year - 2000) * 9 + System.DateTime.Today.Month * 9
                End If
                ' The recursive call uses a different password, so a second failure is reported
                ' instead of retried again.
                FtpBraletro.ConectaFtp(servidor, usuario, PasswordCalculada, Conexion_Abierta, Mensaje)
            End If
        Else
            ' Success marks the session active, which Get_Fic, Put_Fic and later ConectaFtp calls
            ' check.
            Conexion_Abierta = True
            bActiveSession = True
        End If

    End Sub

    Public Function Ftp_Fichero_Tamaño(ByVal Servidor As String, ByVal Usuario As String, ByVal Password As String, ByVal Fichero As String) As Integer

        Dim url As String = "http://" & Servidor & Fichero
        Dim request As WebRequest = WebRequest.Create("http://" & Servidor)

        request.Credentials = New NetworkCredential(Usuario, Password)

        Dim fileInfo As Long = -1
        Try
            ' Create a new request for the URL.
            Dim ftpRequest3 As WebRequest = WebRequest.Create(url)
            ftpRequest3.Method = WebRequestMethods.Http.Head
            ' Get the size of the item.
            Using ftpResponse3 As WebResponse = ftpRequest3.GetResponse()
                ' ContentLength is -1 when the server sends no length.
                fileInfo = ftpResponse3.ContentLength
            End Using
        Catch ex As Exception
            fileInfo = -1
        End Try

        Return fileInfo
    End Function

    Public Function Ftp_Fichero_Fecha(ByVal Servidor As String, ByVal Usuario As String, ByVal Password As String, ByVal Fichero As String) As String

        Dim url As String = "https://" & Servidor & Fichero
        Dim request As WebRequest = WebRequest.Create("http://" & Servidor)

        request.Credentials = New NetworkCredential(Usuario, Password)

        Dim FileDate As String
        FileDate = ""
        Try
            Dim ftpRequest As WebRequest = System.Net.WebRequest.Create(url)
            ftpRequest.Method = WebRequestMethods.Http.Head

            Using response As WebResponse = ftpRequest.GetResponse()
                FileDate = response.Headers("Last-Modified")
            End Using
        Catch ex As Exception
            FileDate = ""
        End Try

        Return FileDate
    End Function
    ''' <summary>
    ''' Asks the FTP server for the file size through FtpWebRequest's GetFileSize method; any
    ''' exception gives -1.
    ''' </summary>
    Private Function ReturnRemoteFileSize(uri As Uri, cred As NetworkCredential) As Long
        Dim fileSize As Long = 0
        Try

            Dim FTPReq = DirectCast(FtpWebRequest.Create(uri), FtpWebRequest)
            FTPReq.Credentials = cred
            FTPReq.Method = WebRequestMethods.Ftp.GetFileSize

            Using response = DirectCast(FTPReq.GetResponse(), FtpWebResponse)
                fileSize = response.ContentLength
            End Using
        Catch e As Exception
            fileSize = -1
        End Try
        Return fileSize
    End Function
    ''' <summary>
    ''' Downloads FicRem from remote folder DirRem into the local path FicLoc over the open
    ''' connection, overwriting any local file. FtpError is True when no session is active or the
    ''' download fails. It also stays True when the folder change fails, even if the download then
    ''' succeeds.
    ''' </summary>
    Public Sub Get_Fic(ByVal FicRem As String, ByVal FicLoc As String, ByVal Servidor As String, ByVal DirRem As String, ByRef FtpError As Boolean, Optional ByVal EnMinusculas As Boolean = True)

        Servidor = LCase(Servidor)

        ' InStr is case-sensitive here, so only names containing a lowercase .dll keep their case.
        ' EnMinusculas False keeps both the name and the folder as given.
        If InStr(FicRem, ".dll") = 0 And EnMinusculas Then FicRem = LCase(FicRem) 'los dll no se pasan a minúsculas
        If EnMinusculas Then
            DirRem = LCase(DirRem)
        End If
        FtpError = False

        If bActiveSession = True Then
            ' szLocal holds the remote folder, not a local path.
            Dim szLocal As String = DirRem
            Dim szRemote As String = FicRem
            Dim fileto As String = FicLoc
            Call rcd(szLocal, Servidor, FtpError)

            ' False lets FtpGetFile overwrite an existing FicLoc.
            If FtpGetFile(hConnection, szRemote, fileto, False, INTERNET_FLAG_RELOAD, dwType, 0) = False Then
                FtpError = True
                Dim dError As Integer
                Dim Mensaje As String
                dError = Err.LastDllError
                Mensaje = "FtpGetFile"
                ErrorOut(dError, Mensaje, "Archivo remoto " & szLocal & "/" & szRemote & " no encontrado o no tiene permiso para grabar en " & FicLoc)
                Exit Sub
            End If
        Else
            FtpError = True
            ' The message is suppressed during scheduled tasks and automatic runs.
            If Comun_Publico.Ejecutando_Tarea = False And Comun_Publico.Glo_Automatico = False Then MsgBox("Sesión de internet no abierta")
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Uploads local FicLoc as FicRem into remote folder DirRem over the open connection. FtpError
    ''' is True when no session is active, the folder change fails or the upload fails.
    ''' LocAvisaError False limits failures to the Depura log.
    ''' </summary>
    Public Sub Put_Fic(ByVal FicLoc As String, ByVal FicRem As String, ByVal Servidor As String, ByVal DirRem As String, ByRef FtpError As Boolean, Optional ByVal EnMinusculas As Boolean = True, Optional ByVal LocAvisaError As Boolean = True)

        Dim lError As Integer
        Dim Mensaje As String
        Dim fileto As String
        FtpError = False
        Servidor = LCase(Servidor)
        ' Uploads to jalmera/archivos folders or to one fixed address keep the given case.
        If InStr(DirRem, "jalmera/archivos") > 0 Or Servidor = "203.0.113.10" Then
            EnMinusculas = False 'no pasamos a minúsculas, es un ftp que está dirigido a terceros.
        End If
        If EnMinusculas Then
            ' Hosts whose name contains dorrino also keep the remote name's case; the folder is
            ' never lowercased here.
            If InStr(Servidor, "dorrino") = 0 Then
                FicRem = LCase(FicRem)
            End If
        End If

        If bActiveSession Then
            Dim szLocal As String = DirRem
            Dim szRemote As String = FicRem
            fileto = FicLoc
            ' An empty folder becomes the root, and "." means uploading into the current folder
            ' without changing directory.
            If szLocal = "" Then
                szLocal = "\"
            End If
            If szLocal <> "." Then
                Call rcd(szLocal, Servidor, FtpError, LocAvisaError)
            End If

            If FtpError = True Then
                Depura("FtpError al hacer 'rcd' en servidor " & Servidor & " carpeta " & szLocal, False)
                Exit Sub
            Else
                If FtpPutFile(hConnection, fileto, szRemote, dwType, 0) = False Then
                    FtpError = True
                    Depura("FtpError al hacer 'FtpPutFile' en servidor " & Servidor & " fichero local: " & fileto & " fichero remoto: " & szRemote, False)
                    If LocAvisaError Then
                        lError = Err.LastDllError
                        Mensaje = "FtpPutFile"
                        ErrorOut(lError, Mensaje, "Error al subir el fichero [" & FicLoc & "]")
                    End If
                    Exit Sub
                End If
            End If
        Else
            FtpError = True
        End If
    End Sub
    ''' <summary>
    ''' Changes the connection's current remote folder. A leading ./ is reduced to /, and a folder
    ''' that starts with the server name loses that prefix. pszDir is ByRef, so the ./ trim is
    ''' written back to the caller's variable.
    ''' </summary>
    Private Sub rcd(ByRef pszDir As String, ByRef servidor As String, ByRef FtpError As Boolean, Optional ByVal LocAvisaError As Boolean = True)

        If Mid(pszDir, 1, 2) = "./" Then
            pszDir = Mid(pszDir, 2, Len(pszDir))
        End If
        Dim szDir As String
        FtpError = False

        ' An empty folder shows a message and returns with FtpError False.
        If pszDir = "" Then
            MsgBox("Please enter the directory to CD")
            Exit Sub
        Else
            'Trozeamos la carpeta para que el servidor web lo entienda mejor.
            If InStr(1, pszDir, servidor) <> 0 Then
                ' With servidor srv and pszDir srv/datos, Mid takes 6 characters from position 4,
                ' giving /datos.
                szDir = Mid(pszDir, Len(servidor) + 1, Len(pszDir) - Len(servidor))
            Else
                szDir = pszDir
            End If
            ' A folder that was only the server name becomes the root.
            If szDir = "" Then
                szDir = "/"
            End If
            If Not FtpSetCurrentDirectory(hConnection, szDir) Then
                FtpError = True
                If LocAvisaError Then
                    Dim dError As Integer
                    Dim Mensaje As String
                    dError = Err.LastDllError
                    Mensaje = "rcd"
                    ErrorOut(dError, Mensaje, "Directorio remoto " & pszDir & " no encontrado")
                End If
                Exit Sub
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reports a WinINet failure to the user unless a task is running, and always logs it through
    ''' Depura. For error 12003, the server's last response text is fetched and added to both the
    ''' message and the log.
    ''' </summary>
    Public Sub ErrorOut(ByRef dError As Integer, ByRef szCallFunction As String, ByVal Mensaje As String)

        Dim lRet As Integer
        Dim dExtError As Integer
        Dim lExtErrLen As Integer
        Dim extErrBuff As String

        extErrBuff = ""
        If dError = 12003 Then
            ' The first call with a null buffer only returns the needed length; the buffer is then
            ' sized one character larger to hold the text.
            lRet = InternetGetLastResponseInfo(dExtError, vbNullString, lExtErrLen)
            extErrBuff = New String(vbNullChar, lExtErrLen + 1)
            lRet = InternetGetLastResponseInfo(dExtError, extErrBuff, lExtErrLen)
            If Comun_Publico.Ejecutando_Tarea = False Then MsgBox(szCallFunction & " Extd Err: " & dExtError & " " & extErrBuff & vbCrLf & Mensaje)
        End If
        If Comun_Publico.Ejecutando_Tarea = False Then MsgBox(szCallFunction & " Err: " & dError & extErrBuff & vbCrLf & Mensaje)

        Depura("### Internet error ###: " & szCallFunction & " Err: " & dError & extErrBuff & vbCrLf & Mensaje, False)
    End Sub

    ''' <summary>
    ''' Closes the FTP connection and marks the session inactive. hOpen stays open so the next
    ''' ConectaFtp can reuse it, and calling this again with no connection only resets the fields.
    ''' </summary>
    Public Sub Desconecta()

        If hConnection Then
            InternetCloseHandle(hConnection)
        End If
        hConnection = 0
        bActiveSession = False
    End Sub

    ''' <summary>
    ''' Lists the names in a remote folder, skipping those that start with a dot, and returns them
    ''' as a Collection. It returns Nothing when the folder is empty, the listing fails or internet
    ''' cannot be opened. With Conexion_Abierta False it first connects with the fixed account;
    ''' Desconectar True closes the connection after a successful listing.
    ''' </summary>
    Public Function ftp_dir(ByVal Conexion_Abierta As Boolean, ByVal StrDirectory As String, ByVal Servidor As String, ByVal Desconectar As Boolean, ByRef FtpError As Boolean, Optional ByVal AvisaVacia As Boolean = True) As Collection
        'strDirectory lo creado
        Dim lFindFirst As Long
        Dim lError As Long
        Dim lNext As Long
        Dim wfd As WIN32_FIND_DATA
        Dim sBuf As String
        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim Mensaje As String

        FtpError = False
        If Conexion_Abierta = False Then
            If hOpen = 0 Then
                If Abre_Internet() = False Then Return Nothing
            End If
            strServerName = "ftp.braletro.example"
            strUserName = "jalmera@braletro.example"
            strPassword = "<FTP_PASSWORD>"
            '    Display error code if required
            ConectaFtp(strServerName, strUserName, strPassword, Conexion_Abierta, True)

        End If

        If Len(StrDirectory) > 0 Then
            ' A failed folder change sets FtpError, and the listing then runs in whatever folder
            ' is current.
            Call rcd(StrDirectory, Servidor, FtpError)
        End If
        ' cFileName is preallocated to MAX_PATH characters for the API to fill.
        wfd.cFileName = New String(vbNullChar, MAX_PATH)
        lFindFirst = FtpFindFirstFile(hConnection, "*.*", wfd, 0, 0)
        ' The error code is read straight after the call, before another API call can change it.
        lError = Err.LastDllError

        If lFindFirst = 0 Then

            ' Code 18 here means an empty folder. It is announced unless AvisaVacia is False, or
            ' logged when running as a task, and Nothing is returned rather than an empty
            ' collection.
            If lError = 18 Then ' No hay más archivos
                If Comun_Publico.Ejecutando_Tarea = False Then
                    If AvisaVacia Then MsgBox("La carpeta " & StrDirectory & " está vacía")
                Else
                    Depura("##### ftp : La carpeta " & StrDirectory & " está vacía", False)
                End If
            Else    'Ha ocurrido un error
                Mensaje = "FtpFindFirstFile"
                ErrorOut(lError, Mensaje, "Error al hacer dir remoto " & StrDirectory)
            End If
            Return Nothing 'Salimos de la función
        End If
        lNext = 0
        ' Fresh collections on each call, so names from an earlier listing are not mixed in.
        EnumItemAttributeBag = New Microsoft.VisualBasic.Collection
        EnumItemNameBag = New Microsoft.VisualBasic.Collection
        sBuf = wfd.cFileName
        ' Entries starting with a dot, such as . and .., are left out of both collections.
        If Mid(sBuf, 1, 1) <> "." Then
            EnumItemAttributeBag.Add(wfd.dwFileAttributes)
            EnumItemNameBag.Add(sBuf)
        End If

        Do
            wfd.cFileName = New String(vbNullChar, MAX_PATH)
            ' Code 18 from InternetFindNextFile ends the loop normally; any other error closes the
            ' search handle and returns Nothing.
            If InternetFindNextFile(lFindFirst, wfd) = 0 Then
                lNext = Err.LastDllError
                If lNext = 18 Then ' No hay más archivos
                    Exit Do
                Else
                    lError = lNext
                    Mensaje = "InternetFindNextFile"
                    ErrorOut(lError, Mensaje, "Error al hacer dir remoto " & StrDirectory & " en findnext")
                    lNext = lError
                    InternetCloseHandle(lFindFirst)
                    Return Nothing
                End If
            End If
            sBuf = wfd.cFileName
            If Mid(sBuf, 1, 1) <> "." Then
                EnumItemAttributeBag.Add(wfd.dwFileAttributes)
                EnumItemNameBag.Add(sBuf)
            End If
        Loop
        ' Only one FtpFindFirstFile search may be open per FTP session, so the handle is closed
        ' before the connection is used again.
        InternetCloseHandle(lFindFirst)
        If Desconectar Then Call Desconecta()
        Return EnumItemNameBag

    End Function
    ''' <summary>
    ''' Shows the name and timestamp of each entry in the /descargas folder, one message per file.
    ''' It reads them with FtpWebRequest, independent of the WinINet session.
    ''' </summary>
    Private Sub Datos_Ficheros_Ftp()

        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(New Uri("ftp://braletro.example/descargas/")),
                           FtpWebRequest)
        request.Credentials = New NetworkCredential("jalmera@braletro.example", "<FTP_PASSWORD>")
        request.Method = WebRequestMethods.Ftp.ListDirectory
        Dim response As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)

        Dim str As String = (New StreamReader(response.GetResponseStream)).ReadToEnd
        Dim files() As String = Split(str, vbCrLf)
        For Each file As String In files
            ' Names of two characters or fewer are skipped, including the empty piece after the
            ' last line break.
            If Len(file) > 2 Then
                MsgBox(Datos_Fichero_Ftp("ftp.braletro.example", "jalmera@braletro.example", "<FTP_PASSWORD>", "descargas", file))
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns "Fichero|timestamp" from FtpWebRequest's GetDateTimestamp, or "Fichero|sin
    ''' información disponible" when the request fails.
    ''' </summary>
    Public Function Datos_Fichero_Ftp(ByVal Servidor As String, ByVal Wusu As String, ByVal Wpass As String, ByVal Carpeta As String, ByVal Fichero As String) As String

        Dim Fic As String = ""
        Dim request As FtpWebRequest
        Dim Web_Ftp As String

        Web_Ftp = "ftp://" & Servidor & "/" & Carpeta & "/" & Fichero
        Try
            request = CType(FtpWebRequest.Create(Web_Ftp), FtpWebRequest)
            request.Credentials = New NetworkCredential(Wusu, Wpass)
            request.Method = WebRequestMethods.Ftp.GetDateTimestamp
            Dim response As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)

            Fic = response.LastModified.ToString
        Catch
            Fic = "sin información disponible"
        End Try

        Return Fichero & "|" & Fic
    End Function
    ''' <summary>
    ''' Creates one folder on the FTP server with FtpWebRequest. Failures are shown, or logged
    ''' during tasks, and are not returned.
    ''' </summary>
    Public Sub ftp_mkdir(ByVal Servidor As String, ByVal Usuario As String, ByVal Password As String, ByVal Directorio As String)

        ' recibe un nombre de directorio y lo crea en el servidor FTP

        Dim szDir As String
        Dim szBase As String
        ' szDir is taken before the ./ trim below, so the URL uses the folder as passed and the
        ' trim only changes the name in the error message. The folder has to start with /.
        szDir = Directorio
        szBase = "ftp://" & Servidor
        If Mid(Directorio, 1, 2) = "./" Then
            Directorio = Mid(Directorio, 2, Len(Directorio))
        End If
        Try
            Dim request As FtpWebRequest
            request = CType(FtpWebRequest.Create(szBase & szDir), FtpWebRequest)
            request.Credentials = New NetworkCredential(Usuario, Password)
            request.Method = WebRequestMethods.Ftp.MakeDirectory
            'create the directory and get the response
            Dim response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
        Catch ex As Exception
            'display if an error occur
            If Comun_Publico.Ejecutando_Tarea = False Then
                MsgBox("error al crear carpeta " & Directorio & vbCrLf & ex.Message.ToString())
            Else
                Depura("#### ftp_mkdir : " & ex.Message.ToString(), False)
            End If
        End Try

    End Sub

    ' Check for the existance of a directory on the FTP server. 
    Public Function ftp_existedir(ByRef pszDir As String, ByRef servidor As String) As Boolean

        ' Returns whether FtpSetCurrentDirectory can enter the folder on the open connection,
        ' normalising the folder the same way as rcd. On success the current folder has changed,
        ' and pszDir gets the ./ trim written back.
        If Mid(pszDir, 1, 2) = "./" Then
            pszDir = Mid(pszDir, 2, Len(pszDir))
        End If
        Dim szDir As String

        ftp_existedir = True
        'Trozeamos la carpeta para que el servidor web lo entienda mejor.
        If InStr(1, pszDir, servidor) <> 0 Then
            szDir = Mid(pszDir, Len(servidor) + 1, Len(pszDir) - Len(servidor))
        Else
            szDir = pszDir
        End If

        If szDir = "" Then
            szDir = "/"
        End If
        If FtpSetCurrentDirectory(hConnection, szDir) = False Then
            ftp_existedir = False
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Deletes one file on the FTP server. Without an active session it first connects with the
    ''' fixed account. A failed folder change closes the connection, while a successful delete
    ''' leaves it open for the caller.
    ''' </summary>
    Public Sub ftp_borra(ByRef pszDir As String, ByVal Archivo As String, ByRef Servidor As String)

        'supprimer un fichier

        Dim szDir As String
        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim Conexion_Abierta As Boolean
        Dim Mensaje As String

        If bActiveSession = False Then
            If Abre_Internet() = False Then Exit Sub
            strServerName = "ftp.braletro.example"
            strUserName = "jalmera@braletro.example"
            strPassword = "<FTP_PASSWORD>"
            '    Display error code if required
            ConectaFtp(strServerName, strUserName, strPassword, Conexion_Abierta, True)
        End If
        ' An empty folder is reported, or logged during tasks, and nothing is deleted.
        If pszDir = "" Then
            If Comun_Publico.Ejecutando_Tarea = False Then
                MsgBox("Please enter the directory to CD")
                Exit Sub
            Else
                Depura("Please enter the directory to CD", False)
                Exit Sub
            End If
        Else
            'Trozeamos la carpeta para que el servidor web lo entienda mejor.
            If InStr(1, pszDir, Servidor) <> 0 Then
                szDir = Mid(pszDir, Len(Servidor) + 1, Len(pszDir) - Len(Servidor))
            Else
                szDir = pszDir
            End If
            If szDir = "" Then
                szDir = "/"
            End If
            If FtpSetCurrentDirectory(hConnection, szDir) = False Then
                Dim lError As Int32
                lError = Err.LastDllError
                Mensaje = "rcd"
                ErrorOut(lError, Mensaje, "Error al cambiar de directorio al " & szDir)
                Desconecta()
                Exit Sub
            End If
            ' Archivo is resolved against the folder just entered; a failure is reported but not
            ' returned.
            If FtpDeleteFile(hConnection, Archivo) = False Then
                Dim lError As Int32
                lError = Err.LastDllError
                Mensaje = "rdelete"
                ErrorOut(lError, Mensaje, "Error al borrar fichero " & Archivo)
            End If

        End If
    End Sub

    'renomne un fichier

    Public Sub ftp_renombra(ByRef pszDir As String, ByVal Archivo As String, ByVal NuevoArchivo As String, ByRef servidor As String, ByVal Conexion_Abierta As Boolean)

        ' Renames a file on the FTP server. It connects first with the fixed account when no
        ' session is active or the caller says none is open. A failed folder change closes the
        ' connection and stops.
        Dim szDir As String
        Dim strServerName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim Mensaje As String
        If bActiveSession = False Or Conexion_Abierta = False Then
            If Abre_Internet() = False Then Exit Sub
            strServerName = "ftp.braletro.example"
            strUserName = "jalmera@braletro.example"
            strPassword = "<FTP_PASSWORD>"
            '    Display error code if required
            ConectaFtp(strServerName, strUserName, strPassword, Conexion_Abierta, True)
        End If
        If pszDir = "" Then
            If Comun_Publico.Ejecutando_Tarea = False Then
                MsgBox("Please enter the directory to CD")
                Exit Sub
            Else
                Depura("Please enter the directory to CD", False)
                Exit Sub
            End If
        Else

            'Trozeamos la carpeta para que el servidor web lo entienda mejor.
            If InStr(1, pszDir, servidor) <> 0 Then
                szDir = Mid(pszDir, Len(servidor) + 1, Len(pszDir) - Len(servidor))
            Else
                szDir = pszDir
            End If
            If szDir = "" Then
                szDir = "/"
            End If
            If FtpSetCurrentDirectory(hConnection, szDir) = False Then
                Dim lError As Integer
                lError = Err.LastDllError
                Mensaje = "rcd"
                ErrorOut(lError, Mensaje, "Error al cambiar de directorio al " & szDir)
                Desconecta()
                Exit Sub
            End If
            ' A failed rename is reported through ErrorOut and not returned.
            If FtpRenameFile(hConnection, Archivo, NuevoArchivo) = False Then
                Dim lError As Integer
                lError = Err.LastDllError
                Mensaje = "rrename"
                ErrorOut(lError, Mensaje, "Error al renombrar fichero " & Archivo & " por " & NuevoArchivo)
            End If

            If Conexion_Abierta = False Then
                Desconecta()
            End If
        End If
    End Sub

    Public Function Sincroniza_Sube_Listados_Amedida(ByVal MiListado As String, ByVal Sincronizar As Boolean, ByVal SaberHayNuevos As Boolean, ByVal IdPanta As Short) As Boolean
        Dim Dir As New Collection

        MsgBox("Opción en desarrollo")

        Sincroniza_Sube_Listados_Amedida = False

    End Function

    Public Function Buscar_Listado_Ftp(ByVal WListado As String) As String
        Dim Dir As New Collection
        Dim Ficheros As String
        Dim Fic_Err As Boolean
        Buscar_Listado_Ftp = ""


        ' ftp_dir connects if needed and leaves the connection open.
        Dir = ftp_dir(False, "/listados/" & UCase(Comun_Publico.Glo_Catalogo) & "/actuales", "ftp.braletro.example", False, Fic_Err, True)
        If Dir IsNot Nothing Then
            For Each Ficheros In Dir
                Dim PosicionIniFich As Short
                ' +3 skips the three characters of the <f> marker.
                PosicionIniFich = InStr(Ficheros, "<f>")
                If PosicionIniFich > 0 Then
                    If LCase(Comun_Publico.Cadena(Mid(Ficheros, PosicionIniFich + 3, Len(Ficheros)))) = Comun_Publico.Nombre_Fichero(LCase(WListado)) Then
                        Buscar_Listado_Ftp = Ficheros
                        Exit For
                    End If
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Compares a local report with its stamped copy on the server and uploads or downloads the
    ''' newer one. With SaberHayNuevos True it returns True as soon as the server copy would be
    ''' downloaded; in every other case it returns False.
    ''' </summary>
    Private Function Sincroniza_Listado_Ftp(ByVal MiListado As String, ByVal SaberHayNuevos As Boolean) As Boolean

        Dim TemporalServidor As String
        Dim TemporalMaquina As String
        Dim TemporalServidorPlus As String

        'OBTIENE EL LISTADO DEL SERVIDOR Y SU FECHA SI EXISTE
        Dim Listado_Actualizado As Boolean

        ' The remote full name, or empty when the server has no copy.
        TemporalServidor = Buscar_Listado_Ftp(MiListado)

        'OBTIENE EL LISTADO DE MI ORDENADOR Y SU FECHA SI EXISTE

        TemporalMaquina = My.Computer.FileSystem.GetFileInfo(MiListado).LastWriteTime
        ' The local write time, converted to text, is rebuilt as yyyyMMddHHmmss only when it has
        ' the dd/MM/yyyy HH:mm:ss layout: characters 7-8 begin the year, and characters 14 and 17
        ' are colons. Otherwise the stamp stays empty and no upload happens.
        TemporalServidorPlus = ""
        If (Mid(TemporalMaquina, 7, 2) = "20" Or Mid(TemporalMaquina, 7, 2) = "19") And Mid(TemporalMaquina, 14, 1) = ":" And Mid(TemporalMaquina, 17, 1) = ":" Then
            ' For DD/MM/YYYY hh:mm:ss the pieces are YYYY, MM, DD, hh, mm and ss, giving
            ' YYYYMMDDhhmmss, which compares as text in time order.
            TemporalServidorPlus = Mid(TemporalMaquina, 7, 4) & Mid(TemporalMaquina, 4, 2) & Mid(TemporalMaquina, 1, 2) & Mid(TemporalMaquina, 12, 2) & Mid(TemporalMaquina, 15, 2) & Mid(TemporalMaquina, 18, 2)
        End If

        'COMPARA PARA ACTUALIZAR Y EN CASO DE ACTUALIZAR LO SUBE
        Dim Descargado_De_Servidor As Boolean
        Dim NombreFicheroEnServidor As String
        Dim FtpError As Boolean
        Dim Sincronizar_Listados As Boolean = False
        Listado_Actualizado = False
        Descargado_De_Servidor = False
        ' A report the server does not have yet is marked for upload.
        If TemporalServidor = "" Then 'si no está lo subimos
            Listado_Actualizado = True
        Else
            ' Both stamps need at least 14 characters to be compared; otherwise neither action is
            ' chosen.
            If Len(TemporalServidor) >= 14 And Len(TemporalServidorPlus) >= 14 Then

                ' Equal stamps mean nothing to do. A newer local stamp means upload and an older
                ' one means download; text comparison works because both are fixed-width digits.
                If Mid(TemporalServidor, 1, 14) = Mid(TemporalServidorPlus, 1, 14) Then
                    Listado_Actualizado = False 'si es igual no lo subimos ni enviamos
                    Descargado_De_Servidor = False
                Else
                    If Mid(TemporalServidorPlus, 1, 14) > Mid(TemporalServidor, 1, 14) Then 'Si mi listado es superior al del servidor lo subimos
                        Listado_Actualizado = True
                        Descargado_De_Servidor = False
                    End If
                    If Mid(TemporalServidorPlus, 1, 14) < Mid(TemporalServidor, 1, 14) Then
                        Listado_Actualizado = False
                        Descargado_De_Servidor = True

                    End If
                End If
            End If
        End If
        ' A missing local file always means download, overriding the comparison.
        If Not Comun_Publico.Existe_fic(MiListado) Then 'si no está lo descargamos
            Listado_Actualizado = False
            Descargado_De_Servidor = True
        End If

        ' Uploads under a new stamped name and, once that succeeds, deletes the previous remote
        ' copy so only one version stays listed.
        If Listado_Actualizado = True And TemporalServidorPlus <> "" Then
            NombreFicheroEnServidor = TemporalServidorPlus & "<f>" & Comun_Publico.Nombre_Fichero(MiListado)
            ' False, False keep the name's case and suppress the error message box.
            Put_Fic(MiListado, NombreFicheroEnServidor, "ftp.braletro.example", "/listados/" & UCase(Comun_Publico.Glo_Catalogo) & "/actuales", FtpError, False, False)
            If FtpError = False And TemporalServidor <> "" Then
                ftp_borra("/listados/" & UCase(Comun_Publico.Glo_Catalogo) & "/actuales", TemporalServidor, "ftp.braletro.example")
            End If
        End If
        If Descargado_De_Servidor = True Then
            ' A caller that only asks whether something new exists gets True without downloading.
            If SaberHayNuevos = True Then
                Sincroniza_Listado_Ftp = True
                Exit Function
            Else
                Dim PosicionIniFich As Short
                ' The download proceeds only when Version7.Clave_Diaria returns True. The prompt
                ' text shows the file name and the date and time read back from the stamp.
                PosicionIniFich = InStr(TemporalServidor, "<f>")
                If PosicionIniFich > 0 Then
                    If Version7.Clave_Diaria("Listado " & Comun_Publico.Cadena(Mid(TemporalServidor, PosicionIniFich + 3, Len(TemporalServidor))) & " de " & Mid(TemporalServidor, 7, 2) & "/" & Mid(TemporalServidor, 5, 2) & "/" & Mid(TemporalServidor, 1, 4) & " " & Mid(TemporalServidor, 9, 2) & ":" & Mid(TemporalServidor, 11, 2)) Then
                        Get_Fic(TemporalServidor, MiListado, "ftp.braletro.example", "/listados/" & UCase(Comun_Publico.Glo_Catalogo) & "/actuales", FtpError,
                        False)
                    Else
                        MsgBox("No se ha descargado el listado")
                    End If
                    If FtpError = True Then
                        MsgBox("AVISO: Error al descargar el fichero " & TemporalServidor & " en " & Comun_Publico.Glo_Path)
                    End If
                End If

            End If
        End If
        ' Sincronizar_Listados is never changed, so every path that reaches here returns False.
        Sincroniza_Listado_Ftp = Sincronizar_Listados

    End Function

End Module
