' Builds and applies a per-user worklist of open DF4 rows (state 'D'), and assembles an L68
' dataset of needs. Carga_Wdf4 clears the WDF4 rows keyed by Glo_Usu and refills them from DF4,
' each with a composed observation text. Graba_Wdf4 reads back only the WDF4 rows whose FTRAWDF4
' is filled in, so it needs Carga_Wdf4 to have run first. For each such row it closes the matching
' DF4 row, then either closes the CFA header or opens a DF4 row for the new code, and finally
' empties WDF4 for the user. Necesidades_Cpc defines the L68 table and hands it to a recursive
' filler.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports WinSCP

Partial Public Class FR_MANT
    Inherits Form

    ''' <summary>
    ''' QueUsuario filters on USUINIDF4 only; the WDF4 rows are always stored under Glo_Usu,
    ''' whatever QueUsuario is.
    ''' </summary>
    Public Sub Carga_Wdf4(ByVal ArtIni As String, ByVal ArtFin As String, ByVal CodTraIni As String, ByVal Observaciones As String, ByVal QueUsuario As String)

        ' Clearing first means a reload never mixes with earlier rows, and the LINWDF4 numbering
        ' can restart at 10 without duplicates.
        Sql("DELETE FROM WDF4 WHERE USUWDF4 = '" & Texto_Sql(Glo_Usu) & "'", "", False, True)
        Dim dt0 As DataSet
        Dim dt1 As DataSet
        Dim dr0 As DataRow
        Dim dr1 As DataRow
        Dim Linea As Integer
        Dim Obs As String
        Dim Grabar As Boolean
        Dim Condicion As String

        Condicion = ""
        ' An empty filter argument adds no condition, so an empty QueUsuario and CodTraIni list
        ' every user and code.
        If QueUsuario <> "" Then Condicion = Condicion & " AND USUINIDF4= '" & Replace(QueUsuario, "'", "''") & "'"
        If CodTraIni <> "" Then Condicion = Condicion & " AND CODTRADF4 = '" & Replace(Cadena(CodTraIni), "'", "''") & "' "
        ' The LEFT joins with ISNULL keep rows that have no client or CPC, giving NOMCLI '' and
        ' NUMCPC 0. The sort order comes from Par("ORDWDF4"), and the range condition is built
        ' from "ArtIni:ArtFin" on DF1DF4.
        Dt0 = Sel("SELECT DF4.*, " &
                  "DESART, " &
                  "ISNULL(NOMCLI,'') AS NOMCLI, " &
                  "ISNULL(NUMCPC,0) AS NUMCPC " &
                  "FROM DF4 " &
                  "INNER JOIN CFA ON DOCDF4 = DOCCFA AND TIPDF4 = TIPCFA AND CFADF4 = NUMCFA " &
                  "INNER JOIN ART ON DF1DF4 = CODART " &
                  "LEFT OUTER JOIN CLI ON CLICFA = CODCLI " &
                  "LEFT OUTER JOIN CPC ON DO1CFA = DOCCPC AND TI1CFA = TIPCPC AND CD1CFA = NUMCPC " &
                  "WHERE " &
                  "ESTCFA <> 'X' AND ESTDF4 = 'D' " &
                  Construct(ArtIni & ":" & ArtFin, "DF1DF4", "A", False) & Condicion & " ORDER BY " & Par("ORDWDF4"), "", "", False, False, "", "", False)

        ' Only saved rows take a number, so three kept rows get 10, 20 and 30 even if rows between
        ' them were filtered out.
        Linea = 0
        For Each dr0 In Dt0.Tables(0).Rows
            Grabar = True
            Obs = ""
            ' A CPC number is formatted with the mask "0000000" plus a space and placed in front.
            ' It sits outside the 65-character Mid below, so Obs can run longer than 65.
            If dr0("NUMCPC") <> 0 Then Obs = formato(dr0("NUMCPC"), "0000000", 0) & " "
            ' Only the first matching DF1 row is used for the dimensions and description.
            dt1 = Sel("SELECT * FROM DF1 WHERE DOCDF1 = '" & Texto_Sql(dr0("DOCDF4")) & "' AND TIPDF1 = '" & Texto_Sql(dr0("TIPDF4")) & "' AND CFADF1 = " & dr0("CFADF4") & " AND CODDF1 = '" & Texto_Sql(dr0("DF1DF4")) & "'", "", "", False, False, "", "", False)
            If dt1.Tables(0).Rows.Count > 0 Then
                If dt1.Tables(0).Rows(0)("DIXDF1") <> 0 Then
                    ' Both dimensions integral, e.g. 100 and 50, take the "N" edit; a value like
                    ' 100.5 takes the "1" edit. Only DIXDF1 is tested for zero.
                    If dt1.Tables(0).Rows(0)("DIXDF1") = Int(dt1.Tables(0).Rows(0)("DIXDF1")) And dt1.Tables(0).Rows(0)("DIYDF1") = Int(dt1.Tables(0).Rows(0)("DIYDF1")) Then
                        Obs = Obs & Mid("(" & mk_edit("N", dt1.Tables(0).Rows(0)("DIXDF1"), False) & "x" & mk_edit("N", dt1.Tables(0).Rows(0)("DIYDF1"), False) & ") " & dt1.Tables(0).Rows(0)("DESDF1") & " " & Cadena(dr0("OBSDF4")) & " " & dr0("NOMCLI"), 1, 65)
                    Else
                        Obs = Obs & Mid("(" & mk_edit("1", dt1.Tables(0).Rows(0)("DIXDF1"), False) & "x" & mk_edit("1", dt1.Tables(0).Rows(0)("DIYDF1"), False) & ") " & dt1.Tables(0).Rows(0)("DESDF1") & " " & Cadena(dr0("OBSDF4")) & " " & dr0("NOMCLI"), 1, 65)
                    End If
                Else
                    Obs = Obs & Mid(dt1.Tables(0).Rows(0)("DESDF1") & " " & Cadena(dr0("OBSDF4")) & " " & dr0("NOMCLI"), 1, 65)
                End If
            Else
                ' With no DF1 row, the article description from ART stands in for DESDF1.
                Obs = Obs & Mid(dr0("DESART") & " " & Cadena(dr0("OBSDF4")) & " " & dr0("NOMCLI"), 1, 65)
            End If

            ' The filter searches the whole Obs, CPC prefix and client name included. A row is
            ' skipped when the text does not appear.
            If Observaciones <> "" Then
                If InStr(Obs, Observaciones) = 0 Then
                    Grabar = False
                End If
            End If
            If Grabar Then
                dr1 = New_row("WDF4")
                dr1("USUWDF4") = Glo_Usu
                Linea = Linea + 10
                dr1("LINWDF4") = Linea
                dr1("DOCDF4WDF4") = dr0("DOCDF4")
                dr1("TIPDF4WDF4") = dr0("TIPDF4")
                dr1("CFADF4WDF4") = dr0("CFADF4")
                dr1("LINDF4WDF4") = dr0("LINDF4")
                dr1("DF1DF4WDF4") = dr0("DF1DF4")
                ' ITRAWDF4 keeps the DF4 code so that Graba_Wdf4 can find the same DF4 row again.
                dr1("ITRAWDF4") = dr0("CODTRADF4")
                dr1("OBSWDF4") = Obs
                QuitarNulos(dr1, True, False, "")
                Graba("WDF4", dr1, "A", "", False, "", "", "", "", "")
            End If
        Next

    End Sub

    ''' <summary>
    ''' UsuarioInicia is stamped both as the closing user and, when empty, as the starting user of
    ''' the new row.
    ''' </summary>
    Public Sub Graba_Wdf4(ByVal UsuarioInicia As String)

        Dim dr0 As DataRow
        Dim dr1 As DataRow = Nothing
        Dim Dt0 As DataSet
        Dim Dt1 As DataSet
        Dim Dt2 As DataSet
        Dim Tra As String = ""
        Dim Lin As String = ""

        ' In SQL, NULL <> '' is not true, so rows with a NULL FTRAWDF4 are excluded along with
        ' empty ones.
        Dt0 = Sel("SELECT * FROM WDF4 WHERE USUWDF4 = '" & Texto_Sql(Glo_Usu) & "' AND FTRAWDF4 <> ''", "", "", False, False, "", "", False)
        For Each dr0 In Dt0.Tables(0).Rows
            ' When ITRAWDF4 or LINDF4WDF4 is blank, its condition is dropped, widening the match
            ' to any 'D' row of the document.
            If Not Nada(dr0("ITRAWDF4"), False) Then
                Tra = " AND CODTRADF4 = '" & Texto_Sql(dr0("ITRAWDF4")) & "' "
            Else
                Tra = ""
            End If
            If Not Nada(dr0("LINDF4WDF4"), True) Then
                Lin = " AND LINDF4 = " & dr0("LINDF4WDF4")
            Else
                Lin = ""
            End If

            Dt1 = Sel("SELECT * FROM DF4 WHERE DOCDF4 = '" & Texto_Sql(dr0("DOCDF4WDF4")) & "' AND TIPDF4 = '" & Texto_Sql(dr0("TIPDF4WDF4")) & "' AND CFADF4 = " & dr0("CFADF4WDF4") & Lin & Tra & " AND ESTDF4 = 'D'", "", "", False, False, "", "", False)
            ' If several rows match, only the first is closed.
            If Dt1.Tables(0).Rows.Count <> 0 Then
                'Si en DF4 ya hay un resguardo, lo daremos por entregado
                dr1 = Dt1.Tables(0).Rows(0)
                dr1("FECFINDF4") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
                dr1("HORFINDF4") = Hora()
                dr1("HFIDF4") = Hora_Decimal(Hora())
                dr1("USUFINDF4") = UsuarioInicia
                dr1("ESTDF4") = "X"
                Graba("DF4", dr1, "", "", False, "", "", "", "", "")
            End If
            ' "XXX" closes the CFA header instead of creating a row. Because Carga_Wdf4 requires
            ' ESTCFA <> 'X', the document's lines stop being listed.
            If dr0("FTRAWDF4") = "XXX" Then
                Sql("UPDATE CFA SET ESTCFA = 'X' WHERE DOCCFA = '" & Texto_Sql(dr0("DOCDF4WDF4")) & "' AND TIPCFA = '" & Texto_Sql(dr0("TIPDF4WDF4")) & "' AND NUMCFA = " & dr0("CFADF4WDF4"), "", False, True)
            Else
                'Aprovechamos esta linea que esta finalizada para crear la nueva si se precisa
                Dt1 = Sel("SELECT * FROM DF4 WHERE DOCDF4 = '" & Texto_Sql(dr0("DOCDF4WDF4")) & "' AND TIPDF4 = '" & Texto_Sql(dr0("TIPDF4WDF4")) & "' AND CFADF4 = " & dr0("CFADF4WDF4") & " AND CODTRADF4 = '" & Texto_Sql(dr0("FTRAWDF4")) & "' AND ESTDF4 = 'P'", "", "", False, False, "", "", False)
                If Dt1.Tables(0).Rows.Count = 0 Then
                    dr1 = New_row("DF4")
                    dr1("DOCDF4") = dr0("DOCDF4WDF4")
                    dr1("TIPDF4") = dr0("TIPDF4WDF4")
                    dr1("CFADF4") = dr0("CFADF4WDF4")
                    ' The new line goes 10 past the highest existing one, e.g. 30 gives 40.
                    dr1("LINDF4") = 10 + Max_Campo("DF4", "LINDF4", "DOCDF4 = '" & Texto_Sql(dr1("DOCDF4")) & "' AND TIPDF4 = '" & Texto_Sql(dr1("TIPDF4")) & "' AND CFADF4 = " & dr1("CFADF4"), "")
                    dr1("DF1DF4") = dr0("DF1DF4WDF4")
                    dr1("CODTRADF4") = dr0("FTRAWDF4")
                    If Nada(dr1("OBSDF4"), False) Then
                        Dt2 = Sel("SELECT DESTRA FROM TRA WHERE CODTRA = '" & Texto_Sql(dr1("CODTRADF4")) & "'", "", "", False, False, "", "", False)
                        ' The TRA description overwrites the WDF4 observation only in memory; the
                        ' work row is not saved back.
                        If Dt2.Tables(0).Rows.Count > 0 Then dr0("OBSWDF4") = Dt2.Tables(0).Rows(0)(0)
                    End If
                    ' Up to 55 characters plus " #NOPREV#" (9 characters) gives at most 64, so the
                    ' outer 65 cut never clips the marker.
                    dr1("OBSDF4") = Mid(Mid(Cadena(dr0("OBSWDF4")), 1, 55) & " #NOPREV#", 1, 65)
                Else
                    dr1 = Dt1.Tables(0).Rows(0)
                End If
                ' New and reused rows alike get today's start stamps and move to state 'D'. An
                ' existing USUINIDF4 is kept.
                dr1("FECINIDF4") = Dato_Especial("!HOY", "", "", True, "", "", "", "", 0)
                dr1("HORINIDF4") = Hora()
                dr1("HINDF4") = Hora_Decimal(Hora())
                If Nada(dr1("USUINIDF4"), False) Then dr1("USUINIDF4") = UsuarioInicia
                dr1("ESTDF4") = "D"
                QuitarNulos(dr1, True, False, "")
                Graba("DF4", dr1, "", "", False, "", "", "", "", "")
            End If
        Next

        ' All of this user's work rows are deleted once the loop ends, including rows whose
        ' FTRAWDF4 was left empty.
        Sql("DELETE FROM WDF4 WHERE USUWDF4 = '" & Texto_Sql(Glo_Usu) & "'", "", False, True)

    End Sub

    ''' <summary>
    ''' Nothing and DBNull both give "". Single quotes are doubled, so a'b becomes a''b, keeping the
    ''' value inside the SQL literal.
    ''' </summary>
    Private Function Texto_Sql(ByVal Valor As Object) As String
        If Valor Is Nothing OrElse IsDBNull(Valor) Then Return ""
        Return Replace(CStr(Valor), "'", "''")
    End Function

    ''' <summary>
    ''' MatIni and MatFin are not passed to Lineas_DPC_Fabricacion. They go only to
    ''' Necesidades_Cpc_Recursiva together with the source lines.
    ''' </summary>
    Public Function Necesidades_Cpc(ByVal FecIni As String, ByVal FecFin As String, ByVal CliIni As String, ByVal CliFin As String, ByVal DieIni As String, ByVal DieFin As String, ByVal ArtIni As String, ByVal ArtFin As String, ByVal PriCli As String, ByVal FamIni As String, ByVal FamFin As String, ByVal MatIni As String, ByVal MatFin As String, ByVal FeeIni As String, ByVal FeeFin As String, ByVal AgeIni As String, ByVal AgeFin As String, ByVal TipCliIni As String, ByVal TipCliFin As String, ByVal NumIni As String, ByVal NumFin As String) As DataSet

        Dim Dt0 As DataSet
        Dim Dt1 As New DataSet
        Dim Tabla As New DataTable

        Rarena()
        ' L68 holds document, type, numbers, article with ordered quantity, and material with its
        ' quantity. String columns are capped at 3, 1 and 20 characters.
        Tabla = New DataTable
        Tabla.TableName = "L68"

        Dim Columna As DataColumn
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.String")
        Columna.ColumnName = "DOCL68"
        Columna.MaxLength = 3
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.String")
        Columna.ColumnName = "TIPL68"
        Columna.MaxLength = 1
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.Double")
        Columna.ColumnName = "CDCL68"
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.Double")
        Columna.ColumnName = "LINL68"
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.String")
        Columna.ColumnName = "ARTL68"
        Columna.MaxLength = 20
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.Double")
        Columna.ColumnName = "CANPEDL68"
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.String")
        Columna.ColumnName = "MATL68"
        Columna.MaxLength = 20
        Tabla.Columns.Add(Columna)
        Columna = New DataColumn
        Columna.DataType = System.Type.GetType("System.Double")
        Columna.ColumnName = "CANMATL68"
        Tabla.Columns.Add(Columna)
        Dt1.Tables.Add(Tabla)

        ' An empty string is passed in the position after FeeFin.
        Dt0 = Lineas_DPC_Fabricacion(FecIni, FecFin, CliIni, CliFin, DieIni, DieFin, ArtIni, ArtFin, PriCli, FamIni, FamFin, FeeIni, FeeFin, "", AgeIni, AgeFin, TipCliIni, TipCliFin, NumIni, NumFin)

        Necesidades_Cpc_Recursiva(Dt0, MatIni, MatFin, Dt1)

        ' Each call writes only the schema, not the rows, overwriting the same L68.XSD file.
        Dt1.WriteXmlSchema(AppDrive & "\WSOFYS-7\L68.XSD")
        Rnormal()
        Necesidades_Cpc = Dt1

    End Function

End Class
