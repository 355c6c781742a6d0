' Fills a form's monthly figure text boxes for one year and one code, reading table M01 when
' Fichero is "ART", M02 for "CLI" and M03 for "PRO". Each call checks its arguments with Nada and
' gives up while Buscando is set. It then zeroes the target boxes, runs a query through Sel, and
' writes each returned row into the boxes through Asigna_y_Edita. Two small helpers switch the
' colours of Msg2 between a highlighted pair and a normal pair taken from MiColor.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrDB = CrystalDecisions.CrystalReports.Engine
Imports Gma.QrCodeNet.Encoding
Imports WinSCP

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Act_Ant is added to the end of each ART box name, so one routine can fill either the plain
    ''' boxes or a second set named with the suffix. When it is empty, the PC, PV and PCV boxes are
    ''' filled as well.
    ''' </summary>
    Private Sub Muestra_Meses(ByVal Año As String, ByVal Cod As String, Fichero As String, ByVal Act_Ant As String)
        ' The year is always checked with Nada(..., True). An ART code is checked with False as
        ' the second argument, and CLI and PRO codes with True. If either check returns True, the
        ' routine exits before any box is changed.
        If Fichero = "ART" Then
            If Nada(Año, True) Or Nada(Cod, False) Then Exit Sub
        Else
            If Nada(Año, True) Or Nada(Cod, True) Then Exit Sub
        End If

        ' While Buscando is set, the call returns at once and leaves the boxes as they were.
        If Buscando Then Exit Sub
        Dim Reader As DataSet : Dim DR As DataRow : Dim i As Short

        Select Case Fichero
            Case "ART"
                ' Every box is zeroed before the query. A year and code with no row in M01 then
                ' show zeros rather than the figures of the previous record.
                Texto("UC01" & Act_Ant).Text = 0
                Texto("UC02" & Act_Ant).Text = 0
                Texto("UC03" & Act_Ant).Text = 0
                Texto("UC04" & Act_Ant).Text = 0
                Texto("UC05" & Act_Ant).Text = 0
                Texto("UC06" & Act_Ant).Text = 0
                Texto("UC07" & Act_Ant).Text = 0
                Texto("UC08" & Act_Ant).Text = 0
                Texto("UC09" & Act_Ant).Text = 0
                Texto("UC10" & Act_Ant).Text = 0
                Texto("UC11" & Act_Ant).Text = 0
                Texto("UC12" & Act_Ant).Text = 0

                Texto("UV01" & Act_Ant).Text = 0
                Texto("UV02" & Act_Ant).Text = 0
                Texto("UV03" & Act_Ant).Text = 0
                Texto("UV04" & Act_Ant).Text = 0
                Texto("UV05" & Act_Ant).Text = 0
                Texto("UV06" & Act_Ant).Text = 0
                Texto("UV07" & Act_Ant).Text = 0
                Texto("UV08" & Act_Ant).Text = 0
                Texto("UV09" & Act_Ant).Text = 0
                Texto("UV10" & Act_Ant).Text = 0
                Texto("UV11" & Act_Ant).Text = 0
                Texto("UV12" & Act_Ant).Text = 0

                Texto("UCV01" & Act_Ant).Text = 0
                Texto("UCV02" & Act_Ant).Text = 0
                Texto("UCV03" & Act_Ant).Text = 0
                Texto("UCV04" & Act_Ant).Text = 0
                Texto("UCV05" & Act_Ant).Text = 0
                Texto("UCV06" & Act_Ant).Text = 0
                Texto("UCV07" & Act_Ant).Text = 0
                Texto("UCV08" & Act_Ant).Text = 0
                Texto("UCV09" & Act_Ant).Text = 0
                Texto("UCV10" & Act_Ant).Text = 0
                Texto("UCV11" & Act_Ant).Text = 0
                Texto("UCV12" & Act_Ant).Text = 0

                ' The PC, PV and PCV boxes are only ever named without the suffix. They are zeroed
                ' and filled only when Act_Ant is empty, so a suffixed call leaves them as they
                ' were.
                If Act_Ant = "" Then
                    Texto("PC01").Text = 0
                    Texto("PC02").Text = 0
                    Texto("PC03").Text = 0
                    Texto("PC04").Text = 0
                    Texto("PC05").Text = 0
                    Texto("PC06").Text = 0
                    Texto("PC07").Text = 0
                    Texto("PC08").Text = 0
                    Texto("PC09").Text = 0
                    Texto("PC10").Text = 0
                    Texto("PC11").Text = 0
                    Texto("PC12").Text = 0

                    Texto("PV01").Text = 0
                    Texto("PV02").Text = 0
                    Texto("PV03").Text = 0
                    Texto("PV04").Text = 0
                    Texto("PV05").Text = 0
                    Texto("PV06").Text = 0
                    Texto("PV07").Text = 0
                    Texto("PV08").Text = 0
                    Texto("PV09").Text = 0
                    Texto("PV10").Text = 0
                    Texto("PV11").Text = 0
                    Texto("PV12").Text = 0

                    Texto("PCV01").Text = 0
                    Texto("PCV02").Text = 0
                    Texto("PCV03").Text = 0
                    Texto("PCV04").Text = 0
                    Texto("PCV05").Text = 0
                    Texto("PCV06").Text = 0
                    Texto("PCV07").Text = 0
                    Texto("PCV08").Text = 0
                    Texto("PCV09").Text = 0
                    Texto("PCV10").Text = 0
                    Texto("PCV11").Text = 0
                    Texto("PCV12").Text = 0
                End If

                Texto("IC01" & Act_Ant).Text = 0
                Texto("IC02" & Act_Ant).Text = 0
                Texto("IC03" & Act_Ant).Text = 0
                Texto("IC04" & Act_Ant).Text = 0
                Texto("IC05" & Act_Ant).Text = 0
                Texto("IC06" & Act_Ant).Text = 0
                Texto("IC07" & Act_Ant).Text = 0
                Texto("IC08" & Act_Ant).Text = 0
                Texto("IC09" & Act_Ant).Text = 0
                Texto("IC10" & Act_Ant).Text = 0
                Texto("IC11" & Act_Ant).Text = 0
                Texto("IC12" & Act_Ant).Text = 0

                Texto("IV01" & Act_Ant).Text = 0
                Texto("IV02" & Act_Ant).Text = 0
                Texto("IV03" & Act_Ant).Text = 0
                Texto("IV04" & Act_Ant).Text = 0
                Texto("IV05" & Act_Ant).Text = 0
                Texto("IV06" & Act_Ant).Text = 0
                Texto("IV07" & Act_Ant).Text = 0
                Texto("IV08" & Act_Ant).Text = 0
                Texto("IV09" & Act_Ant).Text = 0
                Texto("IV10" & Act_Ant).Text = 0
                Texto("IV11" & Act_Ant).Text = 0
                Texto("IV12" & Act_Ant).Text = 0

                Texto("ICV01" & Act_Ant).Text = 0
                Texto("ICV02" & Act_Ant).Text = 0
                Texto("ICV03" & Act_Ant).Text = 0
                Texto("ICV04" & Act_Ant).Text = 0
                Texto("ICV05" & Act_Ant).Text = 0
                Texto("ICV06" & Act_Ant).Text = 0
                Texto("ICV07" & Act_Ant).Text = 0
                Texto("ICV08" & Act_Ant).Text = 0
                Texto("ICV09" & Act_Ant).Text = 0
                Texto("ICV10" & Act_Ant).Text = 0
                Texto("ICV11" & Act_Ant).Text = 0
                Texto("ICV12" & Act_Ant).Text = 0

                ' The year goes through Val, so a non-numeric year compares as 0. The article code
                ' is quoted, with each single quote doubled to keep the literal intact.
                Dim SQl As String = "SELECT * FROM M01 WHERE ANOM01 = " & Val(Año) & " AND ARTM01 = '" & Replace(Cod, "'", "''") & "'"
                Reader = Sel(SQl, "", "", False, False, "", "", False)
                ' Each matching row overwrites the boxes in turn, so if several rows match, the
                ' last one wins. If none match, the zeros set above remain.
                For Each DR In Reader.Tables(0).Rows
                    ' Only ART rows go through QuitarNulos before their columns are read and
                    ' subtracted. The CLI and PRO rows are used as they come.
                    QuitarNulos(DR, True, False, "")
                    For i = 1 To 12
                        ' The column name is built from the prefix, the two-digit month and "M01".
                        ' For example, month 3 reads UC03M01 into the box UC03 followed by the
                        ' suffix. The suffix sits inside the Format pattern, after "00".
                        Asigna_y_Edita(Texto("UC" & Format(i, "00" & Act_Ant)), DR("UC" & Format(i, "00") & "M01"))
                        Asigna_y_Edita(Texto("UV" & Format(i, "00" & Act_Ant)), DR("UV" & Format(i, "00") & "M01"))
                        If Act_Ant = "" Then
                            Asigna_y_Edita(Texto("PC" & Format(i, "00")), DR("PC" & Format(i, "00") & "M01"))
                            Asigna_y_Edita(Texto("PV" & Format(i, "00")), DR("PV" & Format(i, "00") & "M01"))
                        End If
                        Asigna_y_Edita(Texto("IC" & Format(i, "00" & Act_Ant)), DR("IC" & Format(i, "00") & "M01"))
                        Asigna_y_Edita(Texto("IV" & Format(i, "00" & Act_Ant)), DR("IV" & Format(i, "00") & "M01"))

                        ' The UCV, PCV and ICV boxes take the row's V column minus its C column
                        ' for the same month. For example, UV03M01 = 120 and UC03M01 = 100 put 20
                        ' in UCV03.
                        Asigna_y_Edita(Texto("UCV" & Format(i, "00" & Act_Ant)), DR("UV" & Format(i, "00") & "M01") - DR("UC" & Format(i, "00") & "M01"))
                        If Act_Ant = "" Then
                            Asigna_y_Edita(Texto("PCV" & Format(i, "00")), DR("PV" & Format(i, "00") & "M01") - DR("PC" & Format(i, "00") & "M01"))
                        End If
                        Asigna_y_Edita(Texto("ICV" & Format(i, "00" & Act_Ant)), DR("IV" & Format(i, "00") & "M01") - DR("IC" & Format(i, "00") & "M01"))
                    Next
                Next
            Case "CLI"
                Texto("VENENE").Text = 0
                Texto("VENFEB").Text = 0
                Texto("VENMAR").Text = 0
                Texto("VENABR").Text = 0
                Texto("VENMAY").Text = 0
                Texto("VENJUN").Text = 0
                Texto("VENJUL").Text = 0
                Texto("VENAGO").Text = 0
                Texto("VENSEP").Text = 0
                Texto("VENOCT").Text = 0
                Texto("VENNOV").Text = 0
                Texto("VENDIC").Text = 0
                ' The client code also goes through Val and is compared as a number without
                ' quotes. A non-numeric code therefore queries code 0.
                Dim SQl As String = "SELECT * FROM M02 WHERE ANOM02 = " & Val(Año) & " AND CLIM02 = " & Val(Cod)
                Reader = Sel(SQl, "", "", False, False, "", "", False)
                For Each DR In Reader.Tables(0).Rows
                    ' Columns IV01M02 through IV12M02 go in month order into the twelve VEN boxes,
                    ' from VENENE for 01 to VENDIC for 12.
                    Asigna_y_Edita(Texto("VENENE"), DR("IV01M02"))
                    Asigna_y_Edita(Texto("VENFEB"), DR("IV02M02"))
                    Asigna_y_Edita(Texto("VENMAR"), DR("IV03M02"))
                    Asigna_y_Edita(Texto("VENABR"), DR("IV04M02"))
                    Asigna_y_Edita(Texto("VENMAY"), DR("IV05M02"))
                    Asigna_y_Edita(Texto("VENJUN"), DR("IV06M02"))
                    Asigna_y_Edita(Texto("VENJUL"), DR("IV07M02"))
                    Asigna_y_Edita(Texto("VENAGO"), DR("IV08M02"))
                    Asigna_y_Edita(Texto("VENSEP"), DR("IV09M02"))
                    Asigna_y_Edita(Texto("VENOCT"), DR("IV10M02"))
                    Asigna_y_Edita(Texto("VENNOV"), DR("IV11M02"))
                    Asigna_y_Edita(Texto("VENDIC"), DR("IV12M02"))
                Next
            ' The PRO case shares the same twelve VEN boxes as CLI, so whichever case ran last
            ' decides what those boxes show.
            Case "PRO"
                Texto("VENENE").Text = 0
                Texto("VENFEB").Text = 0
                Texto("VENMAR").Text = 0
                Texto("VENABR").Text = 0
                Texto("VENMAY").Text = 0
                Texto("VENJUN").Text = 0
                Texto("VENJUL").Text = 0
                Texto("VENAGO").Text = 0
                Texto("VENSEP").Text = 0
                Texto("VENOCT").Text = 0
                Texto("VENNOV").Text = 0
                Texto("VENDIC").Text = 0
                Dim SQl As String = "SELECT * FROM M03 WHERE ANOM03 = " & Val(Año) & " AND PROM03 = " & Val(Cod)
                Reader = Sel(SQl, "", "", False, False, "", "", False)
                For Each DR In Reader.Tables(0).Rows
                    ' In M03 the IC columns are read, not IV, in the same month order as the CLI
                    ' case: IC01M03 into VENENE through IC12M03 into VENDIC.
                    Asigna_y_Edita(Texto("VENENE"), DR("IC01M03"))
                    Asigna_y_Edita(Texto("VENFEB"), DR("IC02M03"))
                    Asigna_y_Edita(Texto("VENMAR"), DR("IC03M03"))
                    Asigna_y_Edita(Texto("VENABR"), DR("IC04M03"))
                    Asigna_y_Edita(Texto("VENMAY"), DR("IC05M03"))
                    Asigna_y_Edita(Texto("VENJUN"), DR("IC06M03"))
                    Asigna_y_Edita(Texto("VENJUL"), DR("IC07M03"))
                    Asigna_y_Edita(Texto("VENAGO"), DR("IC08M03"))
                    Asigna_y_Edita(Texto("VENSEP"), DR("IC09M03"))
                    Asigna_y_Edita(Texto("VENOCT"), DR("IC10M03"))
                    Asigna_y_Edita(Texto("VENNOV"), DR("IC11M03"))
                    Asigna_y_Edita(Texto("VENDIC"), DR("IC12M03"))
                Next
        End Select
        ' The DataSet from whichever case ran is released once its rows have been copied into the
        ' boxes.
        Reader.Dispose() : Reader = Nothing
    End Sub
    ''' <summary>
    ''' Highlights Msg2 using colour codes "501" for the background and "502" for the text.
    ''' </summary>
    Public Sub Resalta_Msg2()
        Msg2.BackColor = MiColor("501", "", "")
        Msg2.ForeColor = MiColor("502", "", "")
    End Sub
    ''' <summary>
    ''' Returns Msg2 to normal with code "000" for the background and "501" for the text. The
    ''' highlight's background colour therefore becomes the normal text colour.
    ''' </summary>
    Public Sub Normal_Msg2()
        Msg2.BackColor = MiColor("000", "", "")
        Msg2.ForeColor = MiColor("501", "", "")
    End Sub

End Class
