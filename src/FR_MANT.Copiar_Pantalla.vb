' Copies and merges screen definitions stored in CONFIG.MDB, and runs a list of actions over a set
' of data rows. Copiar_Pantalla reads a screen's FRM row and its rows in control tables such as
' LBL, TXT and BOT, each keyed by a column named FRM plus the table name. It rewrites string
' values by text replacement so the source screen name becomes the target name, and saves the
' results with Graba. Actualizar_Pantalla does the same for the control tables only, but keeps
' target rows marked 'B' and adds only source rows whose name is not already present.
' Procesa_Bucle points the shared Fila_Comun at each row in turn and passes every action to
' Procesa_Funcion, with Procesando_Bucle set while the rows are processed.
Imports System.Data.Common
Imports Gma.QrCodeNet.Encoding
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports System.ServiceProcess
Imports CrystalDecisions.Shared

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Copies screen Pi to Pf. Fi/Ff is a second find/replace pair applied conditionally, and
    ''' Ci1..Ci3 with Cf1..Cf3 are up to three extra pairs, each used only when its find text is not
    ''' empty by Nada.
    ''' </summary>
    Private Sub Copiar_Pantalla(Pi As String, Fi As String, Pf As String, Ff As String, Cli_Pro As Boolean, Gen_Cli As Boolean, Automatic As Boolean, Ci1 As String, Cf1 As String, Ci2 As String, Cf2 As String, Ci3 As String, Cf3 As String)
        ' A source named "M-XXX" is refused before any data is touched.
        If Pi = "M-XXX" Then
            MsgBox("Debe especificar la pantalla final")
            Exit Sub
        End If
        ' When either name is empty by Nada the method returns without a message.
        If Not Nada(Pi) And Not Nada(Pf) Then
            ' The target is deleted before the source is read, so a screen is not copied onto itself.
            If UCase(Trim(Pi)) = UCase(Trim(Pf)) Then
                MsgBox("La pantalla final debe ser distinta de la inicial")
                Exit Sub
            End If
            Me.Msg1.Text = Pi & " ---> " & Pf
            Mensaje_Ayuda = ""
            iMensaje_Ayuda = 0
            Dim Dr_Rec As DataRow
            Dim Ds_Rec As DataSet
            Dim Cnn_Datos As String
            Dim Indice As Int16
            Dim Veces As Int16
            Dim Flag As Boolean
            Dim Nom_Campo As String
            Cnn_Datos = Genera_Cnn("CONFIG.MDB")
            Ds_Rec = Sel("SELECT * FROM FRM WHERE NOMFRM = """ & Replace(Pf, """", """""") & """", , Cnn_Datos)
            ' Or and OrElse chain left to right, so the prompt appears only when the target
            ' exists, Automatic is false and the user name does not start with TAREAS. In that
            ' case Rows(0) is sure to exist. Answering No leaves everything unchanged.
            If Ds_Rec.Tables(0).Rows.Count = 0 Or Automatic Or Mid(Glo_Usu, 1, 6) = "TAREAS" OrElse MsgBoxResult.Yes = MsgBox("AVISO IMPORTANTE. La pantalla " & Pf & "  " & Trim(Ds_Rec.Tables(0).Rows(0).Item("TITFRM")) & " ya existe. ¿Desea eliminarla? ", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) Then
                ' The target rows are deleted before the source is read.
                Sql("DELETE FROM FRM WHERE NOMFRM = """ & Replace(Pf, """", """""") & """", Genera_Cnn("CONFIG.MDB", ""), , True)
                Ds_Rec = Sel("SELECT * FROM FRM WHERE NOMFRM = """ & Replace(Pi, """", """""") & """", , Cnn_Datos)
                For Each Dr_Rec In Ds_Rec.Tables(0).Rows
                    QuitarNulos(Dr_Rec)
                    For Indice = 0 To Dr_Rec.Table.Columns.Count - 1
                        ' Flag is always True here, so every FRM column is rewritten through
                        ' Cadena, whatever its type.
                        Flag = True
                        If Flag Then
                            ' Replacing Pi with Pf in every column, including NOMFRM, is what
                            ' makes the saved row belong to the target screen.
                            Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Pi, Pf)
                            ' Fi is replaced unless the value already holds both Pf and Ff. For
                            ' example, with Pi "M-CLI", Pf "M-PRO", Fi "CLIENTES" and Ff
                            ' "PROVEEDORES", "M-CLI CLIENTES" becomes "M-PRO CLIENTES" and then
                            ' "M-PRO PROVEEDORES".
                            If InStr(Cadena(Dr_Rec.Item(Indice)), Pf) = 0 Or InStr(Cadena(Dr_Rec.Item(Indice)), Ff) = 0 Then
                                Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Fi, Ff)
                            End If
                            ' The optional pairs run in order 1, 2, 3, each on the result of the
                            ' one before.
                            If Not Nada(Ci1) Then
                                Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci1, Cf1)
                            End If
                            If Not Nada(Ci2) Then
                                Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci2, Cf2)
                            End If
                            If Not Nada(Ci3) Then
                                Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci3, Cf3)
                            End If
                        End If
                    Next
                    QuitarNulos(Dr_Rec, , False)
                    Graba("FRM", Dr_Rec, , Cnn_Datos, False)
                Next
                Dim Nom_Tabla As String
                Nom_Tabla = ""
                ' Each pass handles one of eight control tables. Each table is keyed by FRM plus
                ' its name, and each row is named by NOM plus its name.
                For Veces = 1 To 8
                    If Veces = 1 Then
                        Nom_Tabla = "LBL"
                    End If
                    If Veces = 2 Then
                        Nom_Tabla = "LIS"
                    End If
                    If Veces = 3 Then
                        Nom_Tabla = "TXT"
                    End If
                    If Veces = 4 Then
                        Nom_Tabla = "BOT"
                    End If
                    If Veces = 5 Then
                        Nom_Tabla = "CUA"
                    End If
                    If Veces = 6 Then
                        Nom_Tabla = "GRA"
                    End If
                    If Veces = 7 Then
                        Nom_Tabla = "DIV"
                    End If
                    If Veces = 8 Then
                        Nom_Tabla = "CSS"
                    End If
                    ' The table's target rows are removed and refilled from the source rows, so
                    ' the target ends with exactly the copied set, apart from the TXT rows skipped
                    ' below.
                    Sql("DELETE FROM " & Nom_Tabla & " WHERE FRM" & Nom_Tabla & " = """ & Replace(Pf, """", """""") & """", Genera_Cnn("CONFIG.MDB", ""), , True)
                    Ds_Rec = Sel("SELECT * FROM " & Nom_Tabla & " WHERE FRM" & Nom_Tabla & " = """ & Replace(Pi, """", """""") & """", , Cnn_Datos,)
                    For Each Dr_Rec In Ds_Rec.Tables(0).Rows
                        QuitarNulos(Dr_Rec)
                        For Indice = 0 To Dr_Rec.Table.Columns.Count - 1
                            ' Only values whose runtime type is String are rewritten; null and
                            ' numeric fields keep their values.
                            If Dr_Rec.Item(Indice).GetType().ToString = "System.String" Then
                                Flag = True
                                ' Values containing "=#DEST1" get none of the general
                                ' replacements, although the BOT branch below can still edit them.
                                If InStr(Dr_Rec.Item(Indice), "=#DEST1") > 0 Then
                                    Flag = False
                                End If
                                If Nom_Tabla = "BOT" Then
                                    ' For buttons whose name contains VD2 or VA2, only the ACCBOT
                                    ' column's prefixed tokens change. For example, with Fi "CLI"
                                    ' and Ff "PRO", "@VD1CLI" becomes "@VD1PRO". The Pi, plain Fi
                                    ' and extra pair replacements are skipped for that column.
                                    If (InStr(Dr_Rec.Item("NOM" & Nom_Tabla), "VD2") > 0 Or InStr(Dr_Rec.Item("NOM" & Nom_Tabla), "VA2") > 0) And (Dr_Rec.Table.Columns(Indice).ColumnName = "ACCBOT") Then
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Dr_Rec.Item(Indice), "@VD0" & Fi, "@VD0" & Ff))
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Dr_Rec.Item(Indice), "@VD1" & Fi, "@VD1" & Ff))
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Dr_Rec.Item(Indice), "@VD2" & Fi, "@VD2" & Ff))
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Dr_Rec.Item(Indice), "@VA0" & Fi, "@VA0" & Ff))
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Dr_Rec.Item(Indice), "@VA1" & Fi, "@VA1" & Ff))
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Dr_Rec.Item(Indice), "@VA2" & Fi, "@VA2" & Ff))
                                        Flag = False
                                    End If
                                End If
                                If Flag Then
                                    Dr_Rec.Item(Indice) = Cadena(Replace(Cadena(Dr_Rec.Item(Indice)), Pi, Pf))
                                    ' This follows the same Fi rule as the FRM copy above.
                                    If InStr(Cadena(Dr_Rec.Item(Indice)), Pf) = 0 Or InStr(Cadena(Dr_Rec.Item(Indice)), Ff) = 0 Then
                                        Dr_Rec.Item(Indice) = Cadena(Replace(Cadena(Dr_Rec.Item(Indice)), Fi, Ff))
                                    End If
                                    If Nom_Tabla <> "GRA" Then
                                        Nom_Campo = Nom_Tabla & "." & Dr_Rec.Item("NOM" & Nom_Tabla) & "." & Dr_Rec.Table.Columns(Indice).ColumnName
                                    End If
                                    If Not Nada(Ci1) Then
                                        Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci1, Cf1)
                                    End If
                                    If Not Nada(Ci2) Then
                                        Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci2, Cf2)
                                    End If
                                    If Not Nada(Ci3) Then
                                        Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci3, Cf3)
                                    End If
                                End If
                            End If
                        Next
                        ' Saltar True means the row is saved. In TXT, the sixteen names listed
                        ' below are not copied, and they are compared after the replacements have
                        ' run.
                        Dim Saltar As Boolean
                        Saltar = True
                        If Veces = 3 Then
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "GARCRP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "GARCPP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "GARCAP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "GARCFP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HORCRP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HORCPP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HORCAP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HORCFP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HOECRP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HOECPP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HOECAP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "HOECFP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "OPECRP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "OPECPP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "OPECAP" Then
                                Saltar = False
                            End If
                            If Dr_Rec.Item("NOM" & Nom_Tabla) = "OPECFP" Then
                                Saltar = False
                            End If
                        End If
                        If Saltar Then
                            QuitarNulos(Dr_Rec, , False)
                            Graba(Nom_Tabla, Dr_Rec, , Cnn_Datos, False)
                        End If
                    Next
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Merges the control rows of screen Pi into Pf without the FRM row or the CUA and GRA tables.
    ''' Existing target rows named like a source row are kept, not overwritten.
    ''' </summary>
    Private Sub Actualizar_Pantalla(Pi As String, Pf As String)
        Dim Dr_Rec As DataRow
        Dim Ds_Rec, Ds_Gra As DataSet
        Dim Cnn_Datos As String
        Dim Nom_Tabla As String
        Dim Flag As Boolean
        ' Slot 0 is never filled; pairs start at index 1. For any Pf other than "WAPP-020", UBound
        ' is 0 and the pair loop does not run.
        Dim Ci_Cambiar(0) As String
        Dim Ci As String
        Dim Cf As String
        Dim InCam As Int16
        Dim Indice As Int16
        Dim Veces As Int16
        Nom_Tabla = ""
        If Pf = "WAPP-020" Then
            ReDim Preserve Ci_Cambiar(UBound(Ci_Cambiar) + 1)
            ' The pairs run in this order, so "GLO_CLIENTE" becomes "GLO_FALLERO" through the
            ' first pair and is turned back into "GLO_CLIENTE" by the third.
            Ci_Cambiar(UBound(Ci_Cambiar)) = "CLIENTE,FALLERO"
            ReDim Preserve Ci_Cambiar(UBound(Ci_Cambiar) + 1)
            Ci_Cambiar(UBound(Ci_Cambiar)) = "ARTÍCULO,CONCEPTO"
            ReDim Preserve Ci_Cambiar(UBound(Ci_Cambiar) + 1)
            Ci_Cambiar(UBound(Ci_Cambiar)) = "GLO_FALLERO,GLO_CLIENTE"
        End If
        If Not Nada(Pi) And Not Nada(Pf) Then
            Me.Msg1.Text = Pi & " ---> " & Pf
            Mensaje_Ayuda = ""
            iMensaje_Ayuda = 0
            Cnn_Datos = Genera_Cnn("CONFIG.MDB")
            For Veces = 1 To 6
                If Veces = 1 Then
                    Nom_Tabla = "LBL"
                End If
                If Veces = 2 Then
                    Nom_Tabla = "LIS"
                End If
                If Veces = 3 Then
                    Nom_Tabla = "TXT"
                End If
                If Veces = 4 Then
                    Nom_Tabla = "BOT"
                End If
                If Veces = 5 Then
                    Nom_Tabla = "DIV"
                End If
                If Veces = 6 Then
                    Nom_Tabla = "CSS"
                End If
                ' Target rows whose APP column is 'B' survive the delete. Because of the existence
                ' check below, they win over source rows with the same name.
                Sql("DELETE FROM " & Nom_Tabla & " WHERE FRM" & Nom_Tabla & " = """ & Replace(Pf, """", """""") & """ AND ISNULL(APP" & Nom_Tabla & ",'') <> 'B'", Genera_Cnn("CONFIG.MDB", ""), , True)
                Ds_Rec = Sel("SELECT * FROM " & Nom_Tabla & " WHERE FRM" & Nom_Tabla & " = """ & Replace(Pi, """", """""") & """", , Cnn_Datos)
                For Each Dr_Rec In Ds_Rec.Tables(0).Rows
                    QuitarNulos(Dr_Rec, , False)
                    For Indice = 0 To Dr_Rec.Table.Columns.Count - 1
                        If Dr_Rec.Item(Indice).GetType().ToString = "System.String" Then
                            Dr_Rec.Item(Indice) = Cadena(Replace(Cadena(Dr_Rec.Item(Indice)), Pi, Pf))
                            For InCam = 1 To UBound(Ci_Cambiar)
                                ' Items 1 and 2 of Get_Campos_Coma's result serve as find and
                                ' replace text.
                                Ci = Get_Campos_Coma(Ci_Cambiar(InCam))(1)
                                Cf = Get_Campos_Coma(Ci_Cambiar(InCam))(2)
                                Dr_Rec.Item(Indice) = Replace(Cadena(Dr_Rec.Item(Indice)), Ci, Cf)
                            Next
                        End If
                    Next
                    ' The lookup uses the row after renaming, so a match on NOM means the target
                    ' already has this control. CSS rows must also match on RES, so one name can
                    ' exist once per RES value.
                    Flag = True
                    If Nom_Tabla = "CSS" Then
                        Ds_Gra = Sel("SELECT * FROM " & Nom_Tabla & " WHERE FRM" & Nom_Tabla & " = """ & Replace(Pf, """", """""") & """ AND NOM" & Nom_Tabla & " = '" & Replace(Dr_Rec.Item("NOM" & Nom_Tabla).ToString, "'", "''") & "' AND RES" & Nom_Tabla & " = '" & Replace(Dr_Rec.Item("RES" & Nom_Tabla).ToString, "'", "''") & "'", , Cnn_Datos,)
                    Else
                        Ds_Gra = Sel("SELECT * FROM " & Nom_Tabla & " WHERE FRM" & Nom_Tabla & " = """ & Replace(Pf, """", """""") & """ AND NOM" & Nom_Tabla & " = '" & Replace(Dr_Rec.Item("NOM" & Nom_Tabla).ToString, "'", "''") & "'", , Cnn_Datos,)
                    End If
                    If Ds_Gra.Tables(0).Rows.Count > 0 Then
                        Flag = False
                    End If
                    If Flag Then
                        QuitarNulos(Dr_Rec, , False)
                        Graba(Nom_Tabla, Dr_Rec, , Cnn_Datos, False)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the MCua entry whose index is the text box's Cua value, following its
    ''' ReadOnly state. A non-numeric Cua changes nothing.
    ''' </summary>
    Private Sub Enable_Cuadro(Txt As MiTextbox)
        Dim Num As String
        Num = Txt.Cua
        If IsNumeric(Num) Then
            MCua(Num).Enabled = Not Txt.ReadOnly
        End If
    End Sub
    ''' <summary>
    ''' Runs the actions in WAcciones once per row of either Ds_Comun or the result of a SELECT. The
    ''' current row is exposed through Fila_Comun.
    ''' </summary>
    Private Sub Procesa_Bucle(Seleccion As String, WAcciones As String)
        Rarena()
        Dim Ds_Dat As DataSet
        If Seleccion = "LISTA" Then
            Ds_Dat = Ds_Comun
        Else
            ' Any text containing SELECT in any case is run as a query after Traduce_Funciones and
            ' Quita_Parentesis. "LISTA" and all other text fall back to Ds_Comun.
            If InStr(UCase(Seleccion), "SELECT") > 0 Then
                Seleccion = Quita_Parentesis(Traduce_Funciones(Seleccion))
                Ds_Dat = Sel(Seleccion)
                ' A query with no tables ends the method; the message is shown only when no task
                ' is running.
                If Ds_Dat.Tables.Count = 0 Then
                    If Ejecutando_Tarea Then
                        Exit Sub
                    Else
                        MsgBox("ERROR EN DATOS BUCLE")
                    End If
                    Exit Sub
                End If
                ' The result table is renamed with the name Fic_Sel derives from the query text.
                Ds_Dat.Tables(0).TableName = Fic_Sel(Seleccion)
            Else
                Ds_Dat = Ds_Comun
            End If
        End If
        If Not Ds_Dat Is Nothing Then
            ' An empty Ds_Comun ends the method, with a message only outside tasks and automatic
            ' runs.
            If Ds_Dat.Tables.Count = 0 Then
                If Not Ejecutando_Tarea And Not Glo_Automatico Then
                    MsgBox("Selección de datos incorrecta para bucle")
                End If
                Exit Sub
            End If
            ' Fila_Comun is cleared before and after the loop, so it holds a row only while the
            ' actions run.
            Fila_Comun = Nothing
            Procesando_Bucle = True
            Dim It As Int16
            Dim Lin() As String
            Rarena()
            For Each Dr_Dat As DataRow In Ds_Dat.Tables(0).Rows
                Ultimo_Aviso = ""
                Glo_Salta_Fila_Bucle = False
                ' Comm_Par5 is set only under this Empresa check on M-CLI with FUN-ENVIAR-EMA in
                ' the actions, and it stays set for later rows.
                If Empresa("RIEGOS01") AndAlso Pantalla = "M-CLI" And InStr(WAcciones, "FUN-ENVIAR-EMA",) > 0 Then
                    Comm_Par5 = "DESDE M-CLI"
                End If
                Fila_Comun = Dr_Dat
                Lin = Get_Partes(WAcciones)
                ' Parts run from index 1, so element 0 of Get_Partes' result is never executed.
                For It = 1 To UBound(Lin)
                    Rarena()
                    ' Parts containing "!P-EMA" have their fields translated twice, first with
                    ' False and then with True, before being run.
                    If InStr(Lin(It), "!P-EMA") > 0 Then
                        Lin(It) = Traduce_Campos(Lin(It), False)
                        Lin(It) = Traduce_Campos(Lin(It), True)
                    End If
                    Procesa_Funcion(Lin(It))
                    ' An action that sets Glo_Salta_Fila_Bucle stops the remaining actions for
                    ' this row only; the next row starts with the flag reset.
                    If Glo_Salta_Fila_Bucle Then Exit For
                Next
            Next
            Procesando_Bucle = False
            Rnormal()
            Fila_Comun = Nothing
            Ds_Dat = Nothing
            Rnormal()
        End If
    End Sub
End Class
