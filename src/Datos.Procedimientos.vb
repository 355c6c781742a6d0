Imports System.IO
Imports Microsoft.Win32
Imports System.Data.SqlClient

Partial Module Datos


    Public Sub Guarda_X_QRIARA(ByVal Art As String, ByVal Alm As String, ByVal Lot As String, ByVal X_QRTARA As String)
        ' 13/11/2022. Esto solo lo envía como parámetro cuando genera QRIARA
        Dim QRIARA_Control As New Gma.QrCodeNet.Encoding.Windows.Forms.QrCodeImgControl
        Dim Qr As String

        ' Article and warehouse are both required. Without them nothing is written.
        If Nada(Art, False) Or Nada(Alm, False) Then QRIARA_Control.Dispose() : Exit Sub


        ' Only runs against SQL Server. Otherwise the call does nothing.
        If SqlServer Then
            Depura("Generando X_QRIARA QR Verifactu " & Art & "-" & Alm & "-" & Lot, False)
            Qr = Cadena(X_QRTARA)
            QRIARA_Control.Text = Qr

            ' The clone is saved and stored, not the control's own image.
            Dim img As Image = QRIARA_Control.Image.Clone()

            Dim Sql As New SqlCommand("UPDATE ARA SET X_QRIARA = @BLOBData WHERE ARTARA = @ART AND ALMARA = @ALM AND LOTARA = @LOT", ConexionSQL)
            Sql.Parameters.Add("@ART", SqlDbType.VarChar).Value = Art
            Sql.Parameters.Add("@ALM", SqlDbType.VarChar).Value = Alm
            ' A missing lot is sent as an empty string, so the update matches rows stored with
            ' an empty lot.
            Sql.Parameters.Add("@LOT", SqlDbType.VarChar).Value = If(Lot, "")
            Dim stream As New MemoryStream()
            ' The QR is stored as JPEG bytes in X_QRIARA.
            img.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg)
            Dim arrImage() As Byte = New Byte(stream.Length - 1) {}
            stream.Position = 0
            stream.Read(arrImage, 0, stream.Length)
            Dim Param_Imagen As SqlParameter
            Param_Imagen = New SqlParameter("@BLOBData", SqlDbType.VarBinary, arrImage.Length, ParameterDirection.Input, False, 0, 0, Nothing, DataRowVersion.Current, arrImage)
            Sql.Parameters.Add(Param_Imagen)
            ' Open throws if the connection is already open, so this expects the module
            ' connection to be closed.
            ConexionSQL.Open()
            Try
                Sql.ExecuteNonQuery()
            Finally
                ConexionSQL.Close()
                stream.Dispose()
                img.Dispose()
                QRIARA_Control.Dispose()
            End Try
        Else
            QRIARA_Control.Dispose()
        End If
    End Sub

    Public Function Proc_Alm_Generico(ByRef Werr As Boolean, ByVal Nombre_Proc_Alm As String, ByVal Cnn_Str As String, Optional ByVal Par1 As String = "", Optional ByVal Par2 As String = "", Optional ByVal Par3 As String = "", Optional ByVal Par4 As String = "") As DataSet
        ' Devuelve un DataSet con la consulta
        Dim Da As New SqlDataAdapter
        Dim Ds As New DataSet
        Dim ConexionLocal As SqlConnection
        Dim Fallos As Short
        Fallos = 0
        'Cadena de Conexión
        Werr = False
        ' An empty connection string falls back to the module connection. Fill opens and
        ' closes a closed connection by itself.
        If Cnn_Str <> "" Then
            ConexionLocal = New SqlConnection(Cnn_Str)
            Da.SelectCommand = New SqlCommand(Nombre_Proc_Alm, ConexionLocal)  'Cadena de conexión
        Else
            Da.SelectCommand = New SqlCommand(Nombre_Proc_Alm, ConexionSQL) 'Conexión por defecto del módulo
        End If
        Da.SelectCommand.CommandType = CommandType.StoredProcedure
        ' Parámetros:
        Da.SelectCommand.Parameters.Add("@CODART", SqlDbType.VarChar, 15).Value = Par1
        ' Timeout is in seconds, so each attempt may wait five minutes.
        Da.SelectCommand.CommandTimeout = 300
        Depura("AccesoDatos: PROCEDIMIENTO ALMACENADO " & Nombre_Proc_Alm & " PARÁMETROS : " & Par1, False)
        Fallos = 0
' Timeout, transport and network errors share the Fallos counter, so there are at most five
' attempts in total. Deadlocks allow up to fifteen, waiting between tries. Matching is on the text
' of the message, so it depends on the language of the SQL client messages.
Reintenta:
        Try  ' Rellena el dataset con el resultado del select
            Werr = False
            Da.Fill(Ds)
            ' Werr is True both for an error and for an empty result. The DataSet is returned
            ' either way, so callers must check Werr before reading rows.
            If Ds.Tables(0).Rows.Count = 0 Then
                Werr = True
            End If
        Catch ex As Exception
            Werr = True
            Fallos = CShort(Fallos + 1)
            If InStr(ex.ToString, "tiempo de espera") > 0 And Fallos < 5 Then
                GoTo Reintenta
            End If
            If InStr(ex.ToString, "en el nivel del transporte") > 0 And Fallos < 5 Then
                GoTo Reintenta
            End If
            If InStr(ex.ToString, "relacionado con la red") > 0 And Fallos < 5 Then
                GoTo Reintenta
            End If
            If InStr(ex.ToString, "interbloqueo") > 0 And Fallos < 15 Then
                Retardo(5, False)
                GoTo Reintenta
            End If
            If Avisa_Error Then
                MsgBox(ex.ToString & " en " & vbCr & Nombre_Proc_Alm & " : " & Par1, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
            End If
            If Not Avisa_Error Then Depura("### Error sub Proc_Alm_Generico ### " & Nombre_Proc_Alm, False)
        End Try
        Return Ds
    End Function
    Public Function PA_Existe_Art(ByVal CodArt As String) As Boolean
        ' Devuelve Verdadero/Falso si existe el Artículo
        Dim Sql As New SqlCommand("PA_EXISTE_ART", ConexionSQL)
        ' Parámetros del Procedimiento Almacenado que se le pasan:
        Sql.CommandType = CommandType.StoredProcedure
        Sql.Parameters.Add("@CODART", SqlDbType.VarChar, 15).Value = CodArt
        ' Parámetro que devuelve el Procedimiento (OUTPUT)
        Sql.Parameters.Add("@RETVALUE", SqlDbType.SmallInt).Direction = ParameterDirection.Output
        ' --------------------------------------------------
        ' SQL NO SE ABRE CONEXION CON LOCK NI NADA ??????????
        ' --------------------------------------------------
        Depura("AccesoDatos: PROCEDIMIENTO ALMACENADO " & Sql.CommandText & " CODART=" & CodArt, False)
        If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
        ' Este Procedimiento no devuelve resultado pero en caso de error general salta al catch
        Try
            Sql.ExecuteNonQuery()
        Catch ex As Exception
            ' Constraint errors and errors raised by the procedures go to the dedicated
            ' message routine. Other errors show a box unless the text contains NO_ERROR.
            If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or
                InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or
                InStr(ex.ToString, "FOREIGN KEY") Then
                Mensaje_Jalmera_Sql(ex.ToString, "")
            Else
                ' El error no Jalmera lo muestra:
                If InStr(ex.ToString, "NO_ERROR") = 0 Then
                    ConexionSQL.Close()
                    MsgBox(ex.ToString & " en " & vbCr & Sql.CommandText, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
                End If
            End If
        End Try
        ConexionSQL.Close()
        ' A return value of 0 means the article does not exist. Any other value counts as
        ' existing.
        If Sql.Parameters("@RETVALUE").Value = 0 Then
            Sql.Dispose()
            Return False
        Else
            Sql.Dispose()
            Return True
        End If
    End Function
    Public Function PA_Buscar_Art(ByVal CodArt As String) As String
        'Busca coincidencia para alguna de las extensiones
        Dim Sql As New SqlCommand("PA_BUSCAR_ART", ConexionSQL)
        Dim WDato As String = ""

        ' Parámetros del Procedimiento Almacenado que se le pasan:
        Sql.CommandType = CommandType.StoredProcedure
        ' The code is sent as up to 20 characters, wider than the 15 used by PA_EXISTE_ART.
        Sql.Parameters.Add("@CODART", SqlDbType.VarChar, 20).Value = CodArt
        ' Parámetro que devuelve el Procedimiento (OUTPUT)
        Sql.Parameters.Add("@RETCODART", SqlDbType.VarChar, 20).Direction = ParameterDirection.Output
        ' --------------------------------------------------
        ' SQL NO SE ABRE CONEXION CON LOCK PARA ESTE PROCESO (no es importante un bloqueo)
        ' --------------------------------------------------
        Depura("AccesoDatos: PROCEDIMIENTO ALMACENADO " & Sql.CommandText, False)
        If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
        ' Este Procedimiento no devuelve resultado pero en caso de error general salta al catch
        Try
            Sql.ExecuteNonQuery()
        Catch ex As Exception
            If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or
                InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or
                InStr(ex.ToString, "FOREIGN KEY") Then
                Mensaje_Jalmera_Sql(ex.ToString, "")
            Else
                ' El error no Jalmera lo muestra:
                If InStr(ex.ToString, "NO_ERROR") = 0 Then
                    ConexionSQL.Close()
                    MsgBox(ex.ToString & " en " & vbCr & Sql.CommandText, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
                End If
            End If
        End Try
        ConexionSQL.Close()
        ' The output code is converted with Cadena before returning, so the caller always gets
        ' a String.
        WDato = Cadena(Sql.Parameters("@RETCODART").Value)
        Sql.Dispose()

        Return WDato
    End Function

    Public Function PA_Contador_Acu(ByVal Operacion As String, ByVal Drn_Acu As Integer, ByVal Ult_Numero As String, ByVal Eor As String, ByVal Doc As String, ByVal Tip As String, ByVal Num As String, ByVal Serie As String, ByVal Caja As String) As Long
        ' Devuelve el Próximo Número de documento correspondiente al Drn_Acu según el contador de ACU
        Dim Cmd As New SqlCommand("PA_CONTADOR_ACU", ConexionSQL)
        Dim WContador As Long
        Dim Cadena_Busq As String
        Dim LotAnio As Boolean

        ' Parámetros del Procedimiento Almacenado que se le pasan:
        Cmd.CommandType = CommandType.StoredProcedure
        Cmd.Parameters.Add("@OPERA", SqlDbType.VarChar, 1).Value = Operacion
        Cmd.Parameters.Add("@DRNACU", SqlDbType.SmallInt).Value = Drn_Acu
        ' Val turns empty or non-numeric text into 0 rather than failing.
        Cmd.Parameters.Add("@ULT_NUMERO", SqlDbType.Int).Value = Val(Ult_Numero)
        Cmd.Parameters.Add("@EOR", SqlDbType.VarChar, 1).Value = Eor
        Cmd.Parameters.Add("@DOC", SqlDbType.VarChar, 3).Value = Doc
        Cmd.Parameters.Add("@TIP", SqlDbType.VarChar, 1).Value = Tip
        Cmd.Parameters.Add("@NUM", SqlDbType.Int).Value = Val(Num)
        Cmd.Parameters.Add("@CAJA", SqlDbType.Int).Value = Val(Caja)
        Cmd.Parameters.Add("@SERIE", SqlDbType.VarChar, 20).Value = Cadena(Serie)
        ' Parámetro que devuelve el Procedimiento (OUTPUT)
        Cmd.Parameters.Add("@RETCONT", SqlDbType.Int).Direction = ParameterDirection.Output
        Cmd.Parameters.Add("@WERR", SqlDbType.SmallInt).Direction = ParameterDirection.Output
        ' --------------------------------------------------
        ' SQL NO SE ABRE CONEXION CON LOCK PARA ESTE PROCESO, NO HAGO CASO. EL PROC. ALMACENADO GESTIONA EL BLOQUEO (sp_getapplock)
        ' --------------------------------------------------
        Depura("AccesoDatos: PROCEDIMIENTO ALMACENADO " & Cmd.CommandText & " Operacion=" & Operacion & "  Drn_Acu=" & CStr(Drn_Acu) & "  Serie=" & Serie & "  Caja=" & Caja, False)
        If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") Or
                InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or
                InStr(ex.ToString, "FOREIGN KEY") Then
                Mensaje_Jalmera_Sql(ex.ToString, "")
            Else
                ' El error no Jalmera lo muestra:
                If InStr(ex.ToString, "NO_ERROR") = 0 Then
                    ConexionSQL.Close()
                    MsgBox(ex.ToString & " en " & vbCr & Cmd.CommandText, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
                End If
            End If
        End Try
        ConexionSQL.Close()
        ' @WERR = 0 is the only success case. Any other value returns 0, so callers must treat
        ' 0 as "no number issued".
        If Cmd.Parameters("@WERR").Value = 0 Then
            WContador = Valor(Cmd.Parameters("@RETCONT").Value)
            '---------------------------------------------------------------------------------------------------
            '13/02/2015 Bookami limita tamaño. Se hará general
            '---------------------------------------------------------------------------------------------------
            If WContador > 9999999 And Operacion = "G" And Drn_Acu <> 35 Then
                ' Esto ya no es así. 13/02/2015. Bookami:
                ' No apaño los pedidos de esta empresa por ahora:
                If Not Empresa("DALLERO") Then
                    ' Only these two counters are brought back to 1. Others keep growing past
                    ' seven digits.
                    If (Drn_Acu = 80 Or Drn_Acu = 81) Then
                        Sql("UPDATE ACU SET NUMACU = 1 WHERE DRNACU = " & CStr(Drn_Acu) & " AND NUMACU = " & CStr(WContador), "", False, True)
                        WContador = 1
                    End If
                End If
            End If

            ' Runs only when the LOTAUTOFOR parameter is "1" and a number is being generated
            ' for counter 35.
            If Operacion = "G" And Drn_Acu = 35 AndAlso Par("LOTAUTOFOR") = "1" Then
                ' -----------------------------------------------------------------------------------------
                ' GENERA EL CONTROL DE LOTE PARA LOS FORMULADOS DE ALMACÉN
                ' Acomoda el número al mes
                ' Empieza el lote de formulado con 4 dígitos del mes y 4 más los números que necesite
                ' Si cambia de mes: 1010001  1020001 .... No cambia nunca más de año porque sería 10000011
                '  Genera el número formateado para inventario
                LotAnio = False
                Cadena_Busq = CStr(WContador)
                ' A counter of four digits or fewer has no year-month prefix, so it is always
                ' offered a restart.
                If Len(Cadena_Busq) > 4 Then
                    ' si pasa de C8R8-0011 a C8R9-0001 el loteForm se declara CADUCADO y pide nuevo lote
                    ' Si ha cambiado el año (primeros 2 dígitos del nº ACU)
                    If Mid(Cadena_Busq, 1, 2) <> Year(Glo_Hoy) - 2000 Or ' si ha cambiado el mes (dígitos 3 y 4 del nº ACU)
                        Val(Mid(Cadena_Busq, 3, 2)) <> Val(Month(Glo_Hoy)) Then
                        LotAnio = True
                    End If
                Else
                    LotAnio = True
                End If
                If LotAnio Then
                    ' The default button is No. Any answer other than Yes keeps the counter
                    ' returned by the procedure.
                    If MsgBoxResult.Yes <> MsgBox("***AVISO*** LA NUMERACIÓN DEL LOTE VA A CAMBIAR" & vbCrLf & vbCrLf & "FECHA:" & Glo_Hoy & vbCrLf & "Contador:" & Cadena_Busq & vbCrLf & vbCrLf & "¿Deseas iniciar lote?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) Then
                        LotAnio = False
                    End If
                End If
                If LotAnio Then
                    ' The new lot number is two digits of year minus 2000, two of month, then
                    ' "0001". For example, year 2025 and month 3 give 25030001, which is eight
                    ' digits.
                    Cadena_Busq = Format(Year(Glo_Hoy) - 2000, "00") & Format(Month(Glo_Hoy), "00") & "0001"
                    ' The string is converted to Long when assigned to WContador.
                    WContador = Cadena_Busq
                    Dim Ds As DataSet
                    ' Lots already saved with the same year-month prefix and the same length
                    ' continue from the highest one instead of restarting at 0001. For
                    ' example, a maximum of 25030007 gives 25030008.
                    Ds = Sel("SELECT MAX(LOTARA) FROM ARA WHERE LOTARA LIKE '" & Mid(Cadena_Busq, 1, 4) & "%' AND LEN(LOTARA) = " & Len(Cadena_Busq), "", "", False, False, "", "", False)
                    If Ds.Tables(0).Rows.Count > 0 Then
                        If Not Nada(Ds.Tables(0).Rows(0).Item(0), True) Then
                            ' A non-numeric maximum is ignored, and the month starts at 0001.
                            If IsNumeric(Ds.Tables(0).Rows(0).Item(0)) Then
                                WContador = Ds.Tables(0).Rows(0).Item(0) + 1
                            End If
                        End If
                    End If
                    ' The chosen lot number is written back to ACU for this counter, so the
                    ' next call continues from it.
                    Sql("UPDATE ACU SET NUMACU = " & CStr(WContador) & " WHERE DRNACU = " & CStr(Drn_Acu), "", False, True)
                End If
            End If
            Cmd.Dispose()
            Return WContador
        Else
            Cmd.Dispose()
            Return 0
        End If
    End Function

    Public Sub PA_New_Car_Tpv(ByVal Doc As String, ByVal Tip As String, ByVal Cdc As String, ByVal Cliente As String, ByVal Fec As String, ByVal Fpa As String, ByVal Fev As String, ByVal WImp_Tot As String, ByVal WBai_Tot As String, ByVal Sre As String)
        ' 05/02/2015. Disponer en ENC y PTE de un campo AGC que indique que se anotó en Autoventa ¿o lo digo a ojo?, lo que ya hace por busqueda
        '   Crear nuevo CAR del día
        '   Borra reg. existente de ese cliente en esa fecha en la tabla CAR
        '   Pasa el ENC a PTE 
        '   Borra de PTE todas las líneas del ENC 
        ' -----------------------------------------------------------------------
        Dim Sql As New SqlCommand("PA_NEW_CAR_TPV", ConexionSQL)
        Dim Fichero As String
        Dim WArt As Boolean

        ' Si es un backoffice abierto:
        If Val(Fpa) = 0 Then
            ' El fpago 0 no es válido porque es el cobro del ticket
            ' Mira si tiene una forma de pago en el detalle (cuando hay varios)
            Fichero = Set_Fic_Cab(Doc, "E")
            ' Assumes the header query returns at least one row.
            Fpa = Get_Cab(WArt, Doc, Tip, Cdc, "E", "FPA" & Fichero, False).Tables(0).Rows(0).Item("FPA" & Fichero)
            ' The warning does not stop the call. The procedure runs with whatever Fpa now
            ' holds.
            If Fpa = 0 Then
                MsgBox("AVISO: No puede generar recibo con la forma de pago 0")
            End If
        End If
        ' Every numeric text argument goes through Val, so blank input is sent as 0.
        Sql.CommandType = CommandType.StoredProcedure
        Sql.Parameters.Add("@DOC", SqlDbType.VarChar, 3).Value = Doc
        Sql.Parameters.Add("@TIP", SqlDbType.VarChar, 1).Value = Tip
        Sql.Parameters.Add("@CDC", SqlDbType.Int).Value = Val(Cdc)
        Sql.Parameters.Add("@CLI", SqlDbType.Int).Value = Val(Cliente)
        Sql.Parameters.Add("@FEC", SqlDbType.DateTime).Value = Fec
        Sql.Parameters.Add("@FPA", SqlDbType.Int).Value = Val(Fpa)
        Sql.Parameters.Add("@FEV", SqlDbType.DateTime).Value = Fev

        Dim prmJUS As SqlParameter
        prmJUS = Sql.Parameters.Add("@JUS", SqlDbType.VarChar, 20)
        ' The justification is the series when one is given. Otherwise it is the document
        ' number formatted to seven digits.
        If Not Nada(Sre, False) Then
            ' En los timosoy lleva la serie recomendable
            prmJUS.Value = Sre
        Else
            prmJUS.Value = formato(Cdc, "0000000", 0)
        End If
        Sql.Parameters.Add("@IMP", SqlDbType.Decimal).Value = Valor(WImp_Tot)
        Sql.Parameters.Add("@COM", SqlDbType.Decimal).Value = Valor(WBai_Tot)
        Depura("AccesoDatos: PROCEDIMIENTO ALMACENADO " & Sql.CommandText, False)
        If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
        Try
            Sql.ExecuteNonQuery()
        Catch ex As Exception
            ConexionSQL.Close()
            If InStr(ex.ToString, "Jalmera:") Or InStr(ex.ToString, "COLUMN REFERENCE") _
                        Or InStr(ex.ToString, "_RESTRICCIONES") Or InStr(ex.ToString, "COLUMN CHECK") Or
                        InStr(ex.ToString, "FOREIGN KEY") Then
                Mensaje_Jalmera_Sql(ex.ToString, "")
            Else
                ' El error no Jalmera lo muestra:
                If InStr(ex.ToString, "NO_ERROR") = 0 Then
                    ConexionSQL.Close()
                    MsgBox(ex.ToString & " en " & vbCr & Sql.CommandText, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
                End If
            End If
        End Try
        ConexionSQL.Close()
        Sql.Dispose()
    End Sub

    Public Sub PA_New_Cob(ByVal Doc As String, ByVal Tip As String, ByVal Cdc As String, ByVal Nrc As String,
                   ByVal Cliente As String, ByVal Fec As String, ByVal Caja As String, ByVal Hora As String,
                   ByVal Operacion As String, ByVal WImp_Tot As String, ByVal Banco As String, ByVal Agente As String,
                   ByVal Usuario As String, ByVal Fpa As String, ByVal Fev As String, ByVal Obs As String)
        Dim Cmd As New SqlCommand("PA_NEW_COB", ConexionSQL)

        If SqlServer Then
            ' si el banco está un blanco salgo. No debe estar en blanco. Si realmente no hubiera que hacer el cobro, es un problema de parametros en PLA (caja)
            If Nada(Banco, False) Then
                MsgBox("AVISO: El parámetro Banco o Caja está en blanco. No se pudo realizar el cobro")
                Exit Sub
            End If

            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.Parameters.Add("@DOC", SqlDbType.VarChar, 3).Value = Doc
            Cmd.Parameters.Add("@TIP", SqlDbType.VarChar, 1).Value = Tip
            Cmd.Parameters.Add("@CDC", SqlDbType.Int).Value = Val(Cdc)
            Cmd.Parameters.Add("@NRC", SqlDbType.Int).Value = Val(Nrc)
            Cmd.Parameters.Add("@CLI", SqlDbType.Int).Value = Val(Cliente)
            Cmd.Parameters.Add("@FEC", SqlDbType.DateTime).Value = Fec
            Cmd.Parameters.Add("@CAJ", SqlDbType.Int).Value = Val(Caja)
            ' The time is sent as a decimal through Valor. The same conversion is used to find
            ' the row again when the observation is added.
            Cmd.Parameters.Add("@HOR", SqlDbType.Decimal).Value = Valor(Hora)
            Cmd.Parameters.Add("@OPE", SqlDbType.VarChar, 2).Value = Operacion
            Cmd.Parameters.Add("@IMP", SqlDbType.Decimal).Value = Valor(WImp_Tot)
            Cmd.Parameters.Add("@BDE", SqlDbType.VarChar, 15).Value = Banco
            Cmd.Parameters.Add("@AGE", SqlDbType.Int).Value = Val(Agente)
            Cmd.Parameters.Add("@USU", SqlDbType.VarChar, 10).Value = Usuario
            Cmd.Parameters.Add("@FPA", SqlDbType.Int).Value = Val(Fpa)

            Dim PRM As SqlParameter
            PRM = Cmd.Parameters.Add("@FEV", SqlDbType.DateTime)
            ' A due date that is not a valid date is sent as NULL.
            If IsDate(Fev) Then
                PRM.Value = Fev
            Else
                PRM.Value = System.DBNull.Value
            End If

            Depura("AccesoDatos: PROCEDIMIENTO ALMACENADO " & Cmd.CommandText, False)
            If ConexionSQL.State = ConnectionState.Closed Then ConexionSQL.Open()
            Try
                Cmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Only NO_ERROR suppresses the message here. There is no separate routing for
                ' constraint errors.
                If InStr(ex.ToString, "NO_ERROR") = 0 Then
                    ConexionSQL.Close()
                    MsgBox(ex.ToString & " en " & vbCr & Cmd.CommandText, MsgBoxStyle.Critical, "AVISO IMPORTANTE")
                End If
            End Try
            ConexionSQL.Close()
            '22/06/2016. Añade la observación en el cobro, si lo hubiera
            If Obs <> "" Then
                ' The filter matches the payment just created by document, number, time and
                ' amount, and only while it still holds the text 'COBRO'. Quotes in the text
                ' are doubled.
                Sql("UPDATE COB SET OBSCOB = '" & Replace(Obs, "'", "''") & "' WHERE DOCCOB = '" & Replace(Doc, "'", "''") & "' AND TIPCOB = '" & Replace(Tip, "'", "''") & "' AND CDCCOB = " & CStr(Val(Cdc)) & " AND NRCCOB = " & CStr(Val(Nrc)) & " AND HORCOB = " & Valor_Update(Hora) & " AND IMPCOB = " & Valor_Update(WImp_Tot) & " AND OBSCOB = 'COBRO'", "", False, True)
            End If
            Cmd.Dispose()
        End If
    End Sub

End Module
