' Keyboard navigation between the form's fields, copying the lines of an existing entry into the
' current one, posting the user's rows from table CA1 as entries once their debe and haber totals
' balance, listing company folders found on local drives, and reading the caret position in the
' DOCUMENTO box. Busca_Txt reads shared flags (No_Enfoque, No_Enfoque1,
' Ha_Enfocado_Txt_En_Txt_Acd, Cancela_Accion, Abriendo_Otra) that other handlers set while focus
' moves. Grabar_CA1 first saves the grids and calls Check_cuadre_CA1, and writes nothing unless
' that check returns True. Copiar_Asiento needs the HER-GRA button enabled and may click it to
' save the target header before any line is copied.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Forms
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports Microsoft.PointOfService
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SigPlusNET
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Partial Public Class FR_MANT
    Inherits Form

    ''' <summary>
    ''' When True, Busca_Txt stops its search after a candidate field fails to take focus, instead
    ''' of trying further fields.
    ''' </summary>
    Dim Abriendo_Otra As Boolean


    ''' <summary>
    ''' Moves focus from field Actual to the next (Direcc &gt; 0) or previous (Direcc &lt; 0)
    ''' editable field. Direcc = 0 does nothing. It walks the column order of Campos, or of the grid
    ''' table when the field has a Lis, wrapping at both ends. The field's Sig or Ant name overrides
    ''' that order.
    ''' </summary>
    Private Sub Busca_Txt(Actual As String, Direcc As Short)
        Dim Actua_As_Txt, Actua_As_Txt_As, Sig_As_Txt As MiTextbox,
            i As Short,
            Ind_Grid As Short,
            Pos, x As Short
        Actua_As_Txt = Texto(Actual)
        ' An empty Lis marks a field of the main form. Any other value sends the search through
        ' the column table of the grid chosen by Gi.
        If Nada(Actua_As_Txt.Lis, False) Then
            If Not (No_Enfoque Or No_Enfoque1) And Direcc <> 0 Then
                i = Campos.Columns.IndexOf(Actua_As_Txt.Nombre)

                ' The 2001-pass cap ends the search even when no field can take focus, so the
                ' wrap-around walk cannot spin forever.
                For x = 0 To 2000
                    ' A Acd action run during this move has already placed focus somewhere, so the
                    ' search must not move it again.
                    If Ha_Enfocado_Txt_En_Txt_Acd Then
                        Ha_Enfocado_Txt_En_Txt_Acd = False
                        Exit Sub
                    End If
                    If No_Enfoque Then Exit For
                    If No_Enfoque1 Then
                        No_Enfoque1 = False
                        Exit Sub
                    End If

                    ' Wrap example with 5 columns: i = 4 and Direcc = 1 gives 5, which resets to
                    ' 0. i = 0 and Direcc = -1 gives -1, which becomes 4.
                    i = i + Direcc
                    If i < 0 Then i = Campos.Columns.Count - 1
                    If i > Campos.Columns.Count - 1 Then i = 0
                    Actua_As_Txt_As = Texto(Campos.Columns(i).ColumnName)

                    If Direcc > 0 Then
                        If Actua_As_Txt.Sig <> "" Then
                            Sig_As_Txt = Texto(Actua_As_Txt.Sig)
                            ' A Sig that names the field itself marks it as the last stop. The
                            ' field's Acd actions run first, with Procesando_Txt_Acd and its name
                            ' set only for that call so other code can see it. The Aca actions run
                            ' next, then the text is fully selected. This is skipped while
                            ' Buscando is set.
                            If Not Buscando And Actua_As_Txt.Sig = Actua_As_Txt.Nombre Then
                                Dim Acc_Das As String
                                Acc_Das = Actua_As_Txt.Acd
                                If Not Acc_Das = "" Then
                                    Procesando_Txt_Acd = True
                                    Procesando_Txt_Acd_Nombre = Actua_As_Txt.Nombre
                                    If (Glo_Desarrollo Or (Glo_DesarrolloBraletro)) And Depura_Fic Then _
                                        Depura("     PROCESA ACCIONES " & Actua_As_Txt.Nombre & ".ACDTXTsig: " & Acc_Das, False)
                                    Procesa_Acciones(Acc_Das)
                                    Procesando_Txt_Acd = False
                                    Procesando_Txt_Acd_Nombre = ""
                                End If
                                Acc_Das = Actua_As_Txt.Aca
                                If Not Acc_Das = "" Then
                                    If (Glo_Desarrollo Or (Glo_DesarrolloBraletro)) And Depura_Fic Then _
                                        Depura("     PROCESA ACCIONES " & Actua_As_Txt.Nombre & ".ACATXT: " & Acc_Das, False)
                                    Procesa_Acciones(Acc_Das)
                                End If
                                If Not Actua_As_Txt.Multiline Then
                                    Actua_As_Txt.SelectionStart = 0
                                    Actua_As_Txt.SelectionLength = Len(Actua_As_Txt.Text)
                                End If
                            End If
                            ' The Sig field replaces the column-order candidate only when it is
                            ' shown (VisSN or Visible) and editable. i is then moved to its column
                            ' so the walk continues from there.
                            If (Sig_As_Txt.VisSN Or Sig_As_Txt.Visible) And Not Sig_As_Txt.ReadOnly Then
                                Actua_As_Txt_As = Sig_As_Txt
                                i = Campos.Columns.IndexOf(Actua_As_Txt_As.Nombre)
                            End If
                        End If
                    Else
                        ' Backward moves mirror the Sig logic with the Ant name, running the same
                        ' Acd and Aca actions when Ant points to the field itself.
                        If Actua_As_Txt.Ant <> "" Then
                            Sig_As_Txt = Texto(Actua_As_Txt.Ant)
                            If Not Buscando And Actua_As_Txt.Ant = Actua_As_Txt.Nombre Then
                                Dim Acc_Das As String
                                Acc_Das = Actua_As_Txt.Acd
                                If Not Acc_Das = "" Then
                                    Procesando_Txt_Acd = True
                                    Procesando_Txt_Acd_Nombre = Actua_As_Txt.Nombre
                                    If (Glo_Desarrollo Or (Glo_DesarrolloBraletro)) And Depura_Fic Then _
                                        Depura("     PROCESA ACCIONES " & Actua_As_Txt.Nombre & ".ACDTXTsig: " & Acc_Das, False)
                                    Procesa_Acciones(Acc_Das)
                                    Procesando_Txt_Acd = False
                                    Procesando_Txt_Acd_Nombre = ""
                                End If
                                Acc_Das = Actua_As_Txt.Aca
                                If Not Acc_Das = "" Then
                                    If (Glo_Desarrollo Or (Glo_DesarrolloBraletro)) And Depura_Fic Then _
                                        Depura("     PROCESA ACCIONES " & Actua_As_Txt.Nombre & ".ACATXT: " & Acc_Das, False)
                                    Procesa_Acciones(Acc_Das)
                                End If
                                If Not Actua_As_Txt.Multiline Then
                                    Actua_As_Txt.SelectionStart = 0
                                    Actua_As_Txt.SelectionLength = Len(Actua_As_Txt.Text)
                                End If
                            End If
                            If (Sig_As_Txt.VisSN Or Sig_As_Txt.Visible) And Not Sig_As_Txt.ReadOnly Then
                                Actua_As_Txt_As = Sig_As_Txt
                                i = Campos.Columns.IndexOf(Actua_As_Txt_As.Nombre)
                            End If
                        End If
                    End If
                    ' A candidate is accepted only if it is a main-form field (empty Lis), shown
                    ' and not read-only. Otherwise the loop keeps stepping.
                    If Actua_As_Txt_As.Lis = "" And (Actua_As_Txt_As.VisSN Or Actua_As_Txt_As.Visible) And Not Actua_As_Txt_As.ReadOnly Then
                        If Tabs > 0 Then
                            ' Campos_Tab gives a 1-based tab for the column caption, so
                            ' subtracting one yields the tab index. For example, 3 gives Pos 2,
                            ' and 0 or below is clamped to 0.
                            Pos = Campos_Tab(Campos.Columns(i).Caption) - 1
                            If Pos < 0 Then Pos = 0
                            If Not No_Enfoque And Not No_Enfoque1 Then
                                ' Pos 0 never selects tab 0. From a tab above 1 it selects tab 1,
                                ' and from tab 1 it leaves the tab unchanged. Any other Pos is
                                ' selected only when it differs from the current tab.
                                If Tab_Act() > 1 And Pos = 0 Then
                                    Tab.SelectedIndex = 1
                                Else
                                    If Tab_Act() <> Pos And Not (Tab_Act() = 1 And Pos = 0) Then _
                                        Tab.SelectedIndex = Pos
                                End If
                            End If
                        End If
                        If No_Enfoque Then Exit For
                        If No_Enfoque1 Then
                            No_Enfoque1 = False
                            Exit Sub
                        End If
                        ' Focus returns True only when focus actually moved. A handler that set
                        ' Cancela_Accion during that change sends focus back to the starting field
                        ' and clears the flag.
                        If Not Actua_As_Txt_As.ReadOnly AndAlso Actua_As_Txt_As.Focus() Then
                            If Cancela_Accion Then
                                Cancela_Accion = False
                                Actua_As_Txt.Focus()
                                Exit Sub
                            End If
                            Exit For
                        End If
                        If Abriendo_Otra Then Exit For
                        If No_Enfoque Then Exit For
                        If No_Enfoque1 Then
                            No_Enfoque1 = False
                            Exit Sub
                        End If
                    End If
                Next
            End If
        Else
            ' The grid branch runs no Acd or Aca actions. It checks only Visible, not VisSN, when
            ' choosing a candidate.
            Ind_Grid = Gi(Actua_As_Txt.Lis)
            If Not (No_Enfoque Or No_Enfoque1) And Direcc <> 0 Then
                i = Campos_Grid(Ind_Grid).Columns.IndexOf(Actua_As_Txt.Nombre)
                For x = 0 To 2000
                    If Ha_Enfocado_Txt_En_Txt_Acd Then
                        Ha_Enfocado_Txt_En_Txt_Acd = False
                        Exit Sub
                    End If

                    i = i + Direcc
                    If i < 0 Then i = Campos_Grid(Ind_Grid).Columns.Count - 1
                    If i > Campos_Grid(Ind_Grid).Columns.Count - 1 Then i = 0
                    Actua_As_Txt_As = Texto(Campos_Grid(Ind_Grid).Columns(i).ColumnName)
                    If Direcc > 0 Then
                        If Actua_As_Txt.Sig <> "" Then
                            Sig_As_Txt = Texto(Actua_As_Txt.Sig)
                            If Sig_As_Txt.Visible And Not Sig_As_Txt.ReadOnly Then
                                Actua_As_Txt_As = Sig_As_Txt
                                i = Campos_Grid(Ind_Grid).Columns.IndexOf(Actua_As_Txt_As.Nombre)
                            End If
                        End If
                    Else
                        If Actua_As_Txt.Ant <> "" Then
                            Sig_As_Txt = Texto(Actua_As_Txt.Ant)
                            If Sig_As_Txt.Visible And Not Sig_As_Txt.ReadOnly Then
                                Actua_As_Txt_As = Sig_As_Txt
                                i = Campos_Grid(Ind_Grid).Columns.IndexOf(Actua_As_Txt_As.Nombre)
                            End If
                        End If
                    End If
                    If Actua_As_Txt_As.Visible And Not Actua_As_Txt_As.ReadOnly Then
                        If Tabs > 0 Then
                            ' The grid columns use the same 1-based Campos_Tab lookup, but here
                            ' the tab is switched whenever it differs, with no special case for
                            ' tab 0.
                            Pos = Campos_Tab(Campos_Grid(Ind_Grid).Columns(i).Caption) - 1
                            If Pos < 0 Then Pos = 0
                            If Tab_Act() <> Pos Then Tab.SelectedIndex = Pos
                        End If
                        ' No_Enfoque also ends the loop here, even when Focus failed.
                        If (Not Actua_As_Txt_As.ReadOnly AndAlso Actua_As_Txt_As.Focus()) OrElse No_Enfoque Then Exit For
                        If No_Enfoque1 Then
                            No_Enfoque1 = False
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies every DAS line of entry TipIni/AsiIni into entry TipFin/AsiFin. Lines are numbered
    ''' after the target's highest LINDAS and take the date FecCas and the DiaCas value. The DASC
    ''' rows are then copied with one INSERT…SELECT.
    ''' </summary>
    Private Sub Copiar_Asiento(TipFin As String, AsiFin As String, FecCas As String, DiaCas As String, TipIni As String, AsiIni As String, Empresa As String)
        Dim Das_Cas_Ini As DataSet,
            Das_Fin, Das_Ini As DataRow,
            Das As DataSet,
            Das_T As DataTable,
            Linermac As Integer,
            Ok, Conserva_Ampliacion_Fac As Boolean,
            Amp, Mens As String,
            e As New EventArgs,
            Boto As MiButton
        ' Copying is refused unless HER-GRA is enabled, which limits it to the modes where that
        ' button is active.
        If Boton("HER-GRA").Enabled = False Then
            MsgBox("Debe realizar el copiado de asiento cuano esté en un asiento nuevo o en modificaciones")
            Exit Sub
        End If

        ' The code treats Ok = True from Get_Cas as "not found" and asks for another number. An
        ' empty answer (or Esc) leaves without changes. An empty TipIni defaults to the target
        ' type.
        Do
            If TipIni = "" Then TipIni = TipFin
            Das_Cas_Ini = Datos.Get_Cas(Ok, TipIni, AsiIni, "*", False)
            If Ok Then
                AsiIni = InputBox("   *** Asiento " & AsiIni & " no existe ***" & vbCrLf & vbCrLf & "Teclee Número de asiento (Esc para salir)", "Asiento:")
                If Nada(AsiIni, False) Then Exit Sub
            Else
                Exit Do
            End If
        Loop
        ' The question is asked only for FAC documents and defaults to No. The answer is used
        ' later, line by line.
        If TextoText("DOCCAS") = "FAC" Then
            If vbYes = MsgBox("¿Desea conservar la ampliación de la factura original?", vbYesNo + vbDefaultButton2, "CONSERVAR AMPLIACIÓN") Then
                Conserva_Ampliacion_Fac = True
            Else
                Conserva_Ampliacion_Fac = False
            End If
        End If
        ' When Fas_Bot returns 1 for HER-GRA, header fields are first copied from the source, with
        ' JUSCAS copied only if it is empty. HER-GRA is then clicked to save the header. If
        ' Ha_Grabado stays False the copy stops. Otherwise the target type and number are read
        ' back from the saved form fields.
        If Fas_Bot(IBot("HER-GRA")) = 1 Then
            Texto("DOCCAS").Text = Das_Cas_Ini.Tables(0).Rows(0)("DOCCAS")
            Texto("EORCAS").Text = Das_Cas_Ini.Tables(0).Rows(0)("EORCAS")
            If Nada(Texto("JUSCAS").Text, False) Then Texto("JUSCAS").Text = Das_Cas_Ini.Tables(0).Rows(0)("JUSCAS")

            Texto("CLACAS").Text = Das_Cas_Ini.Tables(0).Rows(0)("CLACAS")
            Boto = Boton("HER-GRA")
            If Boto.Visible And Boto.Enabled Then Boton_Click(Boto, e)
            If Not Ha_Grabado Then Exit Sub
            TipFin = Texto("TIPCAS").Text
            AsiFin = Texto("ASICAS").Text
        End If
        ' Bajas_Grid_Linea is called for the DAS grid when the current line has no account, before
        ' any lines are added.
        If Nada(Texto("CUEDAS").Text, False) Then Bajas_Grid_Linea("DAS", True)

        ' Numbering continues from the target's current maximum in steps of 10. For example, a
        ' maximum of 30 and three source lines give 40, 50 and 60.
        Linermac = Datos.Max_Campo("DAS", "LINDAS", "TIPDAS = '" & Replace(TipFin, "'", "''") & "' AND ASIDAS = " & Val(AsiFin), "")
        Rarena()
        Das = Datos.Get_Das_All(Ok, TipIni, AsiIni, "*", False)
        For Each Das_Fin In Das.Tables(0).Rows
            ' These are string comparisons on account codes and only warn; the line is still
            ' copied. "6400001" passes the concept 87 range, while "6291" sorts below "640" and
            ' triggers the notice.
            If Das_Fin("CONDAS") = 87 And (Das_Fin("CUEDAS") < "640" Or Das_Fin("CUEDAS") > "64099999999") Then
                MsgBox("AVISO: El concepto 87 sólo puede usarse con cuentas 640")
            End If
            If Das_Fin("CONDAS") = 89 And (Das_Fin("CUEDAS") < "4751" Or Das_Fin("CUEDAS") > "47519999999") Then
                MsgBox("AVISO: El concepto 89 sólo puede usarse con cuentas 4751")
            End If
            ' The copied row keeps every source column except those overwritten below. PUNDAS is
            ' reset to "N" on each copy.
            Das_Ini = Datos.Copy_Row(Das_Fin, "DAS", "DAS")
            Linermac += 10
            Das_Ini("TIPDAS") = TipFin
            Das_Ini("ASIDAS") = AsiFin
            Das_Ini("LINDAS") = Linermac
            Das_Ini("FECDAS") = FecCas
            Das_Ini("DIADAS") = DiaCas
            Das_Ini("PUNDAS") = "N"
            ' For FAC documents, the line text is replaced by the concept's NOMCPT plus the header
            ' JUSCAS unless the user chose to keep it. JUSDAS takes the header NUMCAS in both
            ' cases.
            If TextoText("DOCCAS") = "FAC" Then
                If Conserva_Ampliacion_Fac = False Then
                    'No tomo la amplicion de la linea. Se busca en tabla conceptos del concepto
                    Amp = Datos.Get_Cpt(Ok, Das_Ini("CONDAS"), "*", False).Tables(0).Rows(0)("NOMCPT")
                    Das_Ini("AMPDAS") = Trim(Amp) & " " & TextoText("JUSCAS")
                End If
                Das_Ini("JUSDAS") = TextoText("NUMCAS")
            End If
            ' ActLin_Pre receives an empty table with the DAS schema plus the new row as a one-row
            ' table. This runs before the row is written with mode "A".
            Dim Das_Clon As DataTable = Das_Ini.Table.Clone
            Das_T = Datos.Convierte_Row_Table(Das_Ini)
            Version7.ActLin_Pre(Das_Clon, Das_T)
            Datos.Graba("DAS", Das_Ini, "A", "", False, "", "", "", "", "")
        Next

        ' The DASC rows keep their source LINDASC values, whereas the DAS lines above are
        ' renumbered. The target number is inserted through Val and the source number is compared
        ' as a quoted string.
        Mens = "INSERT INTO DASC (TIPDASC,ASIDASC,LINDASC,CCODASC,FASDASC,IMPDASC,CUEDASC,NOMDASC,AMPDASC) SELECT '" &
            Replace(TipFin, "'", "''") & "'," & Val(AsiFin) & ",LINDASC,CCODASC,FASDASC,IMPDASC,CUEDASC,NOMDASC,AMPDASC FROM DASC WHERE TIPDASC = '" & Replace(TipIni, "'", "''") & "' AND ASIDASC = '" & Replace(AsiIni, "'", "''") & "' "
        Datos.Sql(Mens, "", False, True)
        ' RECALCDASC is set to "N" after the DASC rows have been copied directly.
        Texto("RECALCDASC").Text = "N"

        Rnormal()
        Texto("CUEDAS").Focus()
    End Sub
    ''' <summary>
    ''' Each time the form enters menu mode, an Escape keystroke is queued, which leaves that mode
    ''' again.
    ''' </summary>
    Private Sub FR_MANT_MenuStart(sender As Object, e As EventArgs) Handles Me.MenuStart
        SendKeys.Send("{ESCAPE}")
    End Sub
    ''' <summary>
    ''' Turns the current user's CA1 rows into entries. A new header is created whenever the running
    ''' debe and haber totals are equal, which is true at the start and after each balanced group.
    ''' Example: rows 100 D, 60 H, 40 H share one header; the next row starts another.
    ''' </summary>
    Private Sub Grabar_CA1()
        Dim WDebe As Double,
            Whaber As Double,
            Das As DataRow,
            Cas As DataRow,
            Aux_Cas As DataRow,
            Cas_Sel As DataSet,
            Ok As Boolean,
            Cons As String,
            W1, W2 As Double,
            Cd_Cas_Ini, Cd_Cas_Fin As String
        ' The grids are saved and refreshed first, so the balance check and the posting loop read
        ' CA1 rows that match the screen.
        Graba_Grids("")
        Actualiza_Grids(True, True)
        If Check_cuadre_CA1(W1, W2) = True Then
            ' A zero debe or haber total means one side has no amounts, so nothing is posted.
            If W1 = 0 Or W2 = 0 Then
                MsgBox("Debe especificar apuntes e importes antes de grabar")
                Exit Sub
            End If
            If vbYes = MsgBox("¿Desea grabar los asientos introducidos?", vbYesNo, "GRABAR ASIENTOS") Then
                Cd_Cas_Ini = ""
                Cd_Cas_Fin = ""
                WDebe = 0
                Whaber = 0
                Cas = Nothing
                Das = Nothing
                Cons = "SELECT * FROM CA1 WHERE USUCA1 = '" & Replace(Glo_Usu, "'", "''") & "'"
                Cas_Sel = Datos.Sel(Cons, "", "", False, False, "", "", False)
                For Each Aux_Cas In Cas_Sel.Tables(0).Rows
                    If Not Nada(Aux_Cas("DEBCA1"), False) Or Not Nada(Aux_Cas("HABCA1"), False) Then
                        If WDebe = Whaber Then
                            ' Before a new header is opened, and once more after the loop,
                            ' PA_GENERA_DASC runs on SQL Server for the previous header's type and
                            ' number.
                            If SqlServer And (Cd_Cas_Ini <> "" Or Cd_Cas_Fin <> "") Then
                                Datos.Sql("EXEC PA_GENERA_DASC '" & Replace(Cd_Cas_Ini, "'", "''") & "', '" & Replace(Cd_Cas_Fin, "'", "''") & "'", "", False, True)
                            End If
                            Cas = Datos.New_row("CAS")
                            Cas("USUCAS") = Glo_Usu
                            ' DIACAS is "HIS" when Par("ASI") is "3" and "APU" otherwise.
                            If Par("ASI") = "3" Then
                                Cas("DIACAS") = "HIS"
                            Else
                                Cas("DIACAS") = "APU"
                            End If
                            Cas("TIPCAS") = Texto("TIPO").Text
                            Cas("FECCAS") = Aux_Cas("FECCA1")
                            Cas("JUSCAS") = "RAPIDA"
                            ' Crea_Apunte with "C" creates the header. The code then reads ASICAS
                            ' back from the same row to remember the entry for PA_GENERA_DASC.
                            Version7.Crea_Apunte(Ok, "C", Cas, Das, "", True, False)
                            Cd_Cas_Ini = Cas("TIPCAS")
                            Cd_Cas_Fin = Cas("ASICAS")
                        End If
                        ' A row with both a debe and a haber account produces two lines of the
                        ' same amount, so the running totals stay equal and the next row opens a
                        ' new header.
                        If Not Nada(Aux_Cas("DEBCA1"), False) Then
                            WDebe = WDebe + Valor_00(Aux_Cas("IMPCA1"))
                            Das = Datos.New_row("DAS")
                            Das("IMPDAS") = Valor_00(Aux_Cas("IMPCA1"))
                            Das("CONDAS") = Aux_Cas("CPTCA1")
                            Das("AMPDAS") = Aux_Cas("AMPCA1")
                            Das("COADAS") = "D"
                            Das("JUSDAS") = Aux_Cas("JUSCA1")
                            Das("CUEDAS") = Aux_Cas("DEBCA1")
                            Version7.Crea_Apunte(Ok, "D", Cas, Das, "", True, False)
                        End If
                        If Not Nada(Aux_Cas("HABCA1"), False) Then
                            Whaber = Whaber + Valor(Aux_Cas("IMPCA1"))
                            Das = Datos.New_row("DAS")
                            Das("IMPDAS") = Valor_00(Aux_Cas("IMPCA1"))
                            Das("CONDAS") = Aux_Cas("CPTCA1")
                            Das("AMPDAS") = Aux_Cas("AMPCA1")
                            Das("COADAS") = "H"
                            Das("JUSDAS") = Aux_Cas("JUSCA1")
                            Das("CUEDAS") = Aux_Cas("HABCA1")
                            Version7.Crea_Apunte(Ok, "D", Cas, Das, "", True, False)
                        End If
                    End If
                Next
                If SqlServer And (Cd_Cas_Ini <> "" Or Cd_Cas_Fin <> "") Then
                    Datos.Sql("EXEC PA_GENERA_DASC '" & Replace(Cd_Cas_Ini, "'", "''") & "', '" & Replace(Cd_Cas_Fin, "'", "''") & "'", "", False, True)
                End If
                ' The user's CA1 rows are deleted only after the loop, so the grids refreshed next
                ' show an empty list.
                Datos.Sql("DELETE FROM CA1 WHERE USUCA1 = '" & Replace(Glo_Usu, "'", "''") & "'", "", False, True)
                Actualiza_Grids(True, True)
                Texto("DEBCA1").Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when every debe and haber account exists in Datos.Existe_Mae and the
    ''' totals balance. It also hands back the debe and haber sums through the ByRef parameters.
    ''' Rows are grouped by changes in FECCA1, in the order the query returns them.
    ''' </summary>
    Private Function Check_cuadre_CA1(ByRef Wdebe As Double, ByRef Whaber As Double) As Boolean
        Dim Resultado As Boolean,
            Cons, Utlfec As String,
            Cas As DataSet,
            Aux_Cas As DataRow,
            W1 As Double
        Wdebe = 0
        Whaber = 0
        Utlfec = ""
        Resultado = True
        Cons = "SELECT * FROM CA1 WHERE USUCA1 = '" & Replace(Glo_Usu, "'", "''") & "'"
        Cas = Datos.Sel(Cons, "", "", False, False, "", "", False)
        For Each Aux_Cas In Cas.Tables(0).Rows
            ' IsDate("") is False, so the first row never triggers a comparison. Totals are not
            ' reset when the date changes, so each check covers all rows read so far. For example,
            ' dates with 100/100 and then 50/0 fail at the end with a difference of 50.
            If IsDate(Utlfec) Then
                If CStr(Utlfec) <> Aux_Cas("FECCA1") Then
                    Wdebe = Valor_00(Wdebe)
                    Whaber = Valor_00(Whaber)
                    If Wdebe <> Whaber Then
                        MsgBox("Fecha " & Utlfec & " descuadrada" & Chr(13) & "Debe = " & mk_edit("1", Str(Wdebe), False) & Chr(13) & "Haber = " & mk_edit("1", Str(Whaber), False) & Chr(13) & "Descuadre = " & mk_edit("1", Str(Wdebe - Whaber), False))
                        Resultado = False
                        ' The first unbalanced date stops the scan, so later rows add nothing to
                        ' the totals and no further account messages appear.
                        GoTo Sigf
                    End If
                End If
            End If
            Utlfec = Aux_Cas("FECCA1")
            If Not Nada(Aux_Cas("DEBCA1"), False) Then
                Wdebe = Wdebe + Valor_00(Aux_Cas("IMPCA1"))
                If Datos.Existe_Mae(Aux_Cas("DEBCA1")) = False Then
                    MsgBox("AVISO: Cuenta " & Aux_Cas("DEBCA1") & " no existe")
                    Resultado = False
                End If
            End If
            If Not Nada(Aux_Cas("HABCA1"), False) Then
                Whaber = Whaber + Valor_00(Aux_Cas("IMPCA1"))
                ' A missing account only warns and clears the result. The scan continues so every
                ' missing account is reported.
                If Datos.Existe_Mae(Aux_Cas("HABCA1")) = False Then
                    MsgBox("AVISO: Cuenta " & Aux_Cas("HABCA1") & " no existe")
                    Resultado = False
                End If
            End If
        Next

Sigf:
        ' This final check covers the last date, which no date change follows. It is skipped when
        ' an earlier failure already showed a message.
        W1 = Valor_00(Wdebe) - Valor_00(Whaber)
        If Resultado = True Then
            If W1 <> 0 Then
                MsgBox("Fecha " & Utlfec & " descuadrada" & Chr(13) & "Debe = " & mk_edit("1", Str(Wdebe), False) & Chr(13) & "Haber = " & mk_edit("1", Str(Whaber), False) & Chr(13) & "Descuadre = " & mk_edit("1", Str(Wdebe - Whaber), False))
                Resultado = False
            End If
        End If
        Return Resultado
    End Function
    ''' <summary>
    ''' Fills EMPRESA01 to EMPRESA10 with folder names listed under \SOFYSDAT on drives C through L.
    ''' Names containing ZACT7 and the current Glo_PathSin are skipped. When Glo_Desarrollo is set,
    ''' only drive G is used.
    ''' </summary>
    Private Sub Empresas()
        Dim ej, w_nemp As Short,
            s() As String,
            W_numemp As Short,
            Direc As String
        W_numemp = 0
        ' Errors from absent drives or folders are ignored. Err.Clear after each drive lets the
        ' scan go on to the next one.
        On Error Resume Next
        For ej = 0 To 9
            Direc = Chr(Asc("C") + ej)
            s = Version7.Directorios(Direc & ":\SOFYSDAT", "")
            ' The listing is read from index 1, so entry 0 of the array is never used.
            For w_nemp = 1 To UBound(s)
                If InStr(UCase(s(w_nemp)), "ZACT7") = 0 And UCase(s(w_nemp)) <> UCase(Glo_PathSin) And (Not Glo_Desarrollo Or (Glo_Desarrollo And Direc = "G")) Then
                    W_numemp = W_numemp + 1
                    ' The counter picks the field name, for example 3 gives "EMPRESA03". Exit For
                    ' leaves only the inner loop, so later drives are still scanned, but each of
                    ' them exits on its first match once ten fields are filled.
                    If W_numemp <= 10 Then
                        DirectCast(Texto("EMPRESA" & Format(W_numemp, "00")), TextBox).Text = s(w_nemp)
                    Else
                        Exit For
                    End If
                End If
            Next
            Err.Clear()
        Next
        On Error GoTo 0
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Finds the line Y and column i of the caret in DOCUMENTO. Depending on Tipo_Campo, it stores
    ''' column, line and selection length (XYT), only the line (Y), or the selected text (TXT) in
    ''' the fields named after Campo. With an empty Campo it only returns focus.
    ''' </summary>
    Private Sub Posicion_Escaneo(Campo As String, Tipo_Campo As String)
        Dim Text_As As MiTextbox,
            x, Y, Xpos, i As Short
        Text_As = Texto("DOCUMENTO")

        Y = 1
        Xpos = 0
        ' Y counts carriage returns before the caret, and Xpos keeps the 1-based position of the
        ' last one.
        For x = 1 To Len(Text_As.Text)
            If x < Text_As.SelectionStart Then
                If Mid(Text_As.Text, x, 1) = vbCr Then
                    Y = Y + 1
                    Xpos = x
                End If
            End If
        Next

        ' Example with "AB", CR, LF, "CD" and the caret before "C": SelectionStart is 4, the CR
        ' sits at position 3, so Y = 2 and i = 4 - 3 + 1 = 2.
        i = Text_As.SelectionStart - Xpos + 1
        If Not Nada(Campo, False) Then
            If Tipo_Campo = "XYT" Then
                Texto(Campo & "XCFGDOC").Text = i
                Texto(Campo & "YCFGDOC").Text = Y
                Texto(Campo & "TCFGDOC").Text = Text_As.SelectionLength
            End If
            If Tipo_Campo = "Y" Then
                Texto(Campo).Text = Y
            End If
            If Tipo_Campo = "TXT" Then
                ' SelectionStart is zero-based while Mid is one-based, hence the + 1 when reading
                ' the selected text.
                Texto(Campo).Text = Mid(Text_As.Text, Text_As.SelectionStart + 1, Text_As.SelectionLength)
            End If
        End If
        Text_As.Focus()
    End Sub
End Class
