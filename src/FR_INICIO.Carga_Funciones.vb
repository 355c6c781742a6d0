' Builds an in-memory catalogue of the "(FUN-...=...)" action functions, holding text only and
' running none of them. Carga_Funciones creates the Funciones DataTable with a name column, a
' parameter-count column and three example/description pairs, then registers each function through
' Carga_1_Funcion. Carga_1_Funcion cuts the function name and the argument text out of the first
' example at fixed character positions, derives NPARAM from the pieces Get_Campos returns, and
' appends one row. The columns must exist before any row is added, so the table setup at the top
' of Carga_Funciones has to run before the first registration.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds Funciones from scratch, so calling it again discards the earlier rows instead of
    ''' duplicating them; the order of the registrations below becomes the row order of the table.
    ''' </summary>
    Private Sub Carga_Funciones()

        ' Funciones is the form-level field that Carga_1_Funcion fills; it must be assigned here
        ' before the first registration, since NewRow would fail if the field were still unset.
        Funciones = New System.Data.DataTable
        Dim Col As DataColumn
        Col = New DataColumn
        ' The column type is resolved from its name; FUNCION receives the slice of the first
        ' example from just after the opening parenthesis up to and including the "=".
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "FUNCION"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        Col = New DataColumn
        ' NPARAM is the only numeric column; Carga_1_Funcion writes an upper bound here, with 0
        ' for the "=)" shape and for argument lists that end in "...".
        Col.DataType = System.Type.GetType("System.Int32")
        Col.ColumnName = "NPARAM"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        ' EJEM1/DEJEM1 through EJEM3/DEJEM3 are three example-and-description pairs; only EJEM1 is
        ' parsed, and the other columns are stored exactly as passed.
        Col = New DataColumn
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "EJEM1"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        Col = New DataColumn
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "DEJEM1"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        Col = New DataColumn
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "EJEM2"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        Col = New DataColumn
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "DEJEM2"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        Col = New DataColumn
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "EJEM3"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        Col = New DataColumn
        Col.DataType = System.Type.GetType("System.String")
        Col.ColumnName = "DEJEM3"
        Col.Caption = Col.ColumnName
        Funciones.Columns.Add(Col)

        ' Each first example below is "(FUN-", a 10-character code, "=", the arguments and ")",
        ' because Carga_1_Funcion cuts the name at positions 2 to 16; a code of any other length
        ' would store a wrong name and a shifted argument slice.
        Carga_1_Funcion("(FUN-PROXIM-LIN=DAC)", "VA A LA PROXIMA LINEA DE UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-ANTERI-LIN=DAC)", "VA A LA LINEA ANTERIOR DE UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-NO-SIGUIEN=)", "NO PERMITE QUE SE ACTIVE EL SIGUIENTE CAMPO QUE IRIA DESPUES DE UN INTRO P.E.")
        Carga_1_Funcion("(FUN-SI-SIGUIEN=)", "ACTIVA EL FUNCIONAMIENTO NORMAL DE IR DE UN CAMPO A OTRO CON INTRO")
        Carga_1_Funcion("(FUN-EJECUTABOT=HER-BUS)", "REALIZA LAS ACCIONES DE UN BOTON")
        Carga_1_Funcion("(FUN-COPIAR-DOC=E|ALB|0|11111|E|FAC|0|22222)", "COPIA EL DETALLE DE UN DOCUMENTO EN OTRO")
        Carga_1_Funcion("(FUN-COPIARPANT=)", "COPIA UNA PANTALLA")
        Carga_1_Funcion("(FUN-COPIAR-ESC=ARTICULO1|ARTICULO2)", "COPIA UN ESCANDALLO")
        Carga_1_Funcion("(FUN-ABRE-PANTA=M-ART|(FUN-XXX))", "CARGA UNA PANTALLA (VISTA PREVIA)")
        ' The third argument fills EJEM2 while DEJEM2 keeps its empty default, so a second example
        ' can be stored without a description of its own.
        Carga_1_Funcion("(FUN-CARGA-CONF=)", "CARGA LA CONFIGURACION DEL CONFIG.MDB", "(FUN-CARGA-CONF=M-ART)")
        Carga_1_Funcion("(FUN-TEXTO-ACD-=)", "PROCESA LAS ACCIONES DE DESPUES DE UN TEXTO")
        Carga_1_Funcion("(FUN-FECHA-AÑO-=)", "DEVUELVE EL AÑO ACTUAL")
        Carga_1_Funcion("(FUN-COPIARFICH=C:\FIC1.TXT|C:\FIC2.TXT)", "COPIA UN FICHERO")
        Carga_1_Funcion("(FUN-EJECUTAPRG=C:\PRUEBA.EXE)", "EJECUTA UN FICHERO EXTERNO", "(FUN-EJECUTAPRG=C:\LOQUESEA.BAT)")
        Carga_1_Funcion("(FUN-INSTRUCSQL=UPDATE ART SET PV4ART = PV3ART)", "EJECUTA UNA INSTRUCCION SQL")
        Carga_1_Funcion("(FUN-SELECCIONA=SELECT NOMCLI FROM CLI WHERE CODCLI = 1)", "SELECCIONA UN DATO DE LA BASE DE DATOS")
        Carga_1_Funcion("(FUN-AVISOS-CLI=@CLICAC)", "MUESTRA LOS AVISOS DEL CLIENTE")
        Carga_1_Funcion("(FUN-AVISOS-PRO=@PROCFP)", "MUESTRA LOS AVISOS DEL PROVEEDOR")
        Carga_1_Funcion("(FUN-CALCULAMAX=DFC|LINDFC|DOCDFC='@DOCCFC' AND TIPDFC='@TIPDFC' AND CDCDFC=@CDCDFC)", "CALCULA EL MAXIMO VALOR DE UN CAMPO DE UN FICHERO", "(FUN-CALCULAMAX=CLI|CODCLI|)")
        ' Only the first example feeds NPARAM: its trailing "...)" records 0, while the nested
        ' second example is kept as plain text and never parsed.
        Carga_1_Funcion("(FUN-CALCOPERAC=12|+|32|...)", "CALCULA UNA OPERACION", "(FUN-CALCOPERAC=1|+|(FUN-CALCULAMAX=CLI|CODCLI|))")
        Carga_1_Funcion("(FUN-CALC-FECHA=!HOY|-|30)", "CALCULA LA FECHA QUITADO O PONIENDO DIAS A HOY")
        Carga_1_Funcion("(FUN-DEPURAMEN-=)", "ACTIVA O DESACTIVA LOS MENSAJES DE DEPURACION")
        Carga_1_Funcion("(FUN-DEPURAFIC-=)", "ACTIVA O DESACTIVA LA ESCRITURA EN EL FICHERO DEPURA.TXT")
        Carga_1_Funcion("(FUN-ACTIVA-LIS=DAC)", "ACTIVA UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-TABVISIBLE=2|NO)", "OCULTA UNA PESTAÑA DE UN TAB")
        Carga_1_Funcion("(FUN-COND-MODIF=ACCIONES SI|ACCIONES NO)", "EJECUTA LAS ACCIONES O NO SEGUN SI ESTAMOS O NO EN MODIFICACIONES")
        Carga_1_Funcion("(FUN-COND-ALTAS=ACCIONES SI|ACCIONES NO)", "EJECUTA LAS ACCIONES O NO SEGUN SI ESTAMOS O NO EN ALTAS")
        Carga_1_Funcion("(FUN-ENABLE-TXT=BUS01|N)", "HABILITA O DESHABILITA UN CAMPO DE TEXTO", "(FUN-ENABLE-TXT=BUS01|S)")
        Carga_1_Funcion("(FUN-ENABLE-BOT=HER-ACE|N)", "HABILITA O DESHABILITA UN BOTON", "(FUN-ENABLE-BOT=HER-ACE|S)")
        Carga_1_Funcion("(FUN-PROCESATRA=ENVIODATOS)", "PROCESA UNA CONFIGURACION DE CFGTRA DE ENVIO O RECEPCION DE DATOS")
        Carga_1_Funcion("(FUN-MUESTRATXT=)", "MUESTRA TODOS LOS TEXTOS QUE TENGA LA PANTALLA")
        Carga_1_Funcion("(FUN-ENABLETTXT=)", "HABILITA TODOS LOS TEXTOS QUE TENGA LA PANTALLA")
        Carga_1_Funcion("(FUN-COND-ENTXT=CODCLI|ACCIONES SI|ACCIONES NO)", "EJECUTA UNAS ACCIONES O NO DEPENDIENDO DE SI UN TEXTO ESTA HABILITADO O NO")
        Carga_1_Funcion("(FUN-CONDIC-TAB=1|ACCIONES SI|ACCIONES NO)", "EJECUTA UNAS ACCIONES U OTRAS EN FUNCION DEL TAB ACTIVO")
        Carga_1_Funcion("(FUN-ACTIVA-TAB=3)", "ACTIVA UNA PESTAÑA ")
        Carga_1_Funcion("(FUN-DESACT-LIS=DAC)", "DESACTIVA UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-COMACT-CUA=@TEXTODELCUADRO)", "COMPRUEBA LA ACTIVACION DE UN CUADRO EN FUNCION DE LA ACTIVACION DEL TEXTO DE ESE CUADRO")
        Carga_1_Funcion("(FUN-DESACT-BOT=HER-GRA)", "DESACTIVA UN BOTON")
        Carga_1_Funcion("(FUN-ACTIVA-BOT=HER-GRA)", "ACTIVA UN BOTON")
        ' Three example/description pairs fill all six example columns; the parameter count still
        ' comes from the first example alone.
        Carga_1_Funcion("(FUN-IMPRIMELIS=CAC_010.RPT|REGACT|ALBARANES|(VALORA|N|TEXTOS|N))", "IMPRIME DIRECTAMENTE EL CAC_010.RPT POR LA IMPRESORA ALBARANES SIN VALORAR Y CON TEXTOS", "(FUN-IMPRIMELIS=CRC_010.RPT|REGACT|)", "IDEM POR LA IMPRESORA POR DEFECTO", "(FUN-IMPRIMELIS=CRC_010*|REGACT|ALBARANES)", "SALE LA PANTALLA CON TODOS LOS CRC PARA SELECCIONAR")
        Carga_1_Funcion("(FUN-IMPRIMIR--=REGACT)", "IMPRIME EL REGISTRO ACTUAL")
        Carga_1_Funcion("(FUN-COPIAR-TAR=CLIINI|CLIFIN|ARTICULO)", "COPIA UNA TARIFA DE UN CLIENTE A OTRO")
        Carga_1_Funcion("(FUN-LEER-REGIS=CLI;CODCLI|NOMCLI,TELCLI,POBCLI|CODCLI=30;#CODIGO|#NOMBRE|#TELEFONO|#POBLACION)", "LEE DATOS DE UN FICHERO Y LOS PONE EN CAMPOS DE PANTALLA")
        Carga_1_Funcion("(FUN-GRABAR-LIS=)", "GRABA TODOS LOS CAMBIOS QUE ESTÉN PENDIENTES EN LAS LISTAS")
        Carga_1_Funcion("(FUN-GRAB-REGIS=CLI;CODCLI|NOMCLI|TELCLI|POBCLI;CODCLI=30;#CODIGO|#NOMBRE|#TELEFONO|#POBLACION)", "ESCRIBE DATOS EN UN FICHERO")
        Carga_1_Funcion("(FUN-CUENTAPUNT=@CUENTA)", "PONE LOS CEROS DE UNA CUENTA CONTABLE CUANDO TECLEAMOS EL . O LA , EN MEDIO")
        Carga_1_Funcion("(FUN-CALCULANIF=@CIF)", "CALCULA LA LETRA DEL NIF")
        Carga_1_Funcion("(FUN-BUCLEDATOS=SELECT * FROM CLI|(FUN-XXXXXXXXXX=)(FUN-yyyyyyyyyy=))", "SELECCIONA UNOS DATOS Y REALIZA UN BUCLE CON ELLOS, PROCESANDO LAS FUNCIONES INDICADAS PARA CADA REGISTRO", "(FUN-BUCLEDATOS=(FUN-CONCATENAR=SELECT * FROM CLI WHERE|(FUN-CONSTRUYE-=N|CODCLI|1:100|N|NOMCLI|A*|A))|(FUN-MENSAJE-01=(FUN-CONCATENAR=Codigo:|!D-CODCLI|Nombre:|!D-NOMCLI))")
        Carga_1_Funcion("(FUN-AÑO-FECHA-=@FECHA)", "DEVUELVE EL AÑO DE LA FECHA")
        Carga_1_Funcion("(FUN-CONSTRUYE-=N|CODCLI|1:10|N|NOMCLI|A*|A|10:20|FECCLI|F|...)", "CONSTRUYE UN FILTRO. LA PRIMERA N SIGNIFICA SI ES LISTADO SI O NO")
        Carga_1_Funcion("(FUN-MEDIDA-DES=@MATDES|@MEDDES|#IMPDES)", "CORRIGE EL IMPORTE DEL MATERIAL EN FUNCION DE LAS MEDIDAS DE FABRICACION Y LAS MEDIDAS QUE SE USAN PARA INCORPORARLO A UN ESCANDALLO DE ORDEN SUPERIOR")
        Carga_1_Funcion("(FUN-CANCELABOT=AVISO CANCELADO PORQUE LO QUE SEA)", "CANCELA EL BOTON QUE SE ACABA DE PULSAR")
        Carga_1_Funcion("(FUN-HAZ-COBROS=@ACUMULA)", "LLAMADA A LA CONFIRMACIÓN DE LOS COBROS, PAGOS, TALONES, ETC QUE ESTÉN EN CO1")
        Carga_1_Funcion("(FUN-HAZ-PAGOS-=@ACUMULA)", "LLAMADA A LA CONFIRMACIÓN DE LOS PAGOS QUE ESTEN EN PA1")
        Carga_1_Funcion("(FUN-CANCELA-AC=)", "CANCELA LA ACCION QUE SE ESTA REALIZANDO EN ESE MOMENTO. P.E. GRABAR UNA LINEA DEL DETALLE")
        Carga_1_Funcion("(FUN-SINUEVALIN=(FUN-XXXXXXXXX=)(FUN-YYYYYYYYYY=))", "EJECUTA LAS ACCIONES SI ES UNA LINEA NUEVA. UNA DE LAS ACCIONES PODRIA SER (FUN-CANCELA-AC=)")
        Carga_1_Funcion("(FUN-SIMODIFLIN=(FUN-XXXXXXXXXX=)(FUN-YYYYYYYYYY=))", "EJECUTA LAS ACCIONES SI ES UNA MODIFICACION DE UNA LINEA. P.E. UNA DE LAS ACCIONES PUEDE SER (FUN-CANCELA-AC=)")
        Carga_1_Funcion("(FUN-REC-SALDOS=)", "RECALCULA LOS SALDOS DE LA CONTABILIDAD")
        Carga_1_Funcion("(FUN-FECHA-ESOK=@FECHA|01/01/2002|31/12/2008)", "COMPRUEBA SI UNA FECHA ESTA ENTRE DOS FECHAS EN CONCRETO. DEVUELVE SI O NO")
        Carga_1_Funcion("(FUN-ASIGNACION=CODCLI|23)", "ASIGNA UN TEXTO O VALOR A UNA CASILLA DE TEXTO")
        Carga_1_Funcion("(FUN-MENSAJE-01=EL MENSAJE QUE DESEE)", "MUESTRA UN MENSAJE")
        Carga_1_Funcion("(FUN-MENSAJE-SN=¿Desea hacer las acciones Si?|ACCIONES SI|ACCIONES NO)", "EJECUTA UNAS ACCIONES U OTRAS EN FUNCION DE SI SE ELIGE S O N. POR DEFECTO SE PONE QUE N")
        Carga_1_Funcion("(FUN-MENSAJE-NS=ACCIONES SI|ACCIONES NO)", "EJECUTA UNAS ACCIONES U OTRAS EN FUNCION DE SI SE ELIGE S O N. POR DEFECTO SE PONE QUE S")
        Carga_1_Funcion("(FUN-CANCELAR--=)", "CANCELA LO QUE SE ESTE HACIENDO. P.E. ALTAS O MODIFICACIONES")
        Carga_1_Funcion("(FUN-ENFOCA-LIS=)", "ENFOCA LA LISTA PRINCIPAL")
        Carga_1_Funcion("(FUN-ENFOCA-TXT=CODCLI)", "ENFOCA UN TEXTO. EL CURSOR SE PONE EN EL TEXTO")
        Carga_1_Funcion("(FUN-ASIGNACIO1=NOMCLI|@RZSCLI)", "ASIGNA SI ES UN TEXTO Y ESTÁ EN BLANCO")
        Carga_1_Funcion("(FUN-ASIGNACIO2=CODCLI|33)", "ASIGNA SI ES UN NUMERO Y ES CERO")
        Carga_1_Funcion("(FUN-ASIGNACIOE=CODCLI|33)", "ASIGNA SI ESTA HABILITADO")
        Carga_1_Funcion("(FUN-CONCATENAR=DATO1|DATO2|DATO3|...)", "CONCATENA UNA SERIE DE DATOS")
        Carga_1_Funcion("(FUN-ACTU-LISTA=LISTA)", "ACTUALIZA LA LISTA PRINCIPAL", "(FUN-ACTU-LISTA=DAC)", "ACTUALIZA LA LISTA SECUNDARIA DAC")
        Carga_1_Funcion("(FUN-ACTU-LIS-C=CAC|ESTCAC = 'P' AND CLICAC = @CODCLI AND NRECAC = 'PRUEBA')", "ACTUALIZA LA LISTA CON UNAS CONDICIONES DE SELECCION")
        Carga_1_Funcion("(FUN-CALCULAFOR=10 * 2 - @LINEA)", "CALCULA UNA FORMULA MATEMATICA")
        Carga_1_Funcion("(FUN-PRIMER-LIN=DAC)", "VA A LA PRIMERA LINEA DE UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-ULTIMA-LIN=DAC)", "VA A LA ULTIMA LINEA DE UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-BOTVISIBLE=HERGRA|SI|HER-BUS|NO|...)", "VISUALIZA O NO LOS BOTONES")
        Carga_1_Funcion("(FUN-TXTVISIBLE=CODCLI|NO|NOMCLI|SI|RZSCLI|SI)", "VISUALIZA O NO LOS TEXTOS")
        Carga_1_Funcion("(FUN-LBLVISIBLE=CODCLI|NO|NOMCLI|SI|RZSCLI|SI)", "VISUALIZA O NO LOS LABELS")
        Carga_1_Funcion("(FUN-ACTUCUADRO=CUADROIVA|IVACLI)", "ACTUALIZA EL CUADROIVA EN FUNCION DEL TEXTO IVACLI")
        Carga_1_Funcion("(FUN-BORRALINEA=DAC)", "BORRA LA LINEA ACTUAL DE UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-GRABALINEA=DAC)", "GRABA LA LINEA ACTUAL DE UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-AÑADELINEA=DAC)", "GENERA UNA LINEA NUEVA EN UNA LISTA SECUNDARIA")
        Carga_1_Funcion("(FUN-CALCMAXLIN=DFC|LINDFC)", "CALCULA EL VALOR MÁXIMO DE UNA LISTA.EL NOMBRE DE LA LISTA DEBE COINCIDIR CON EL NOMBRE DE LA TABLA")
        Carga_1_Funcion("(FUN-CONDVALORS=(@PROCLI|=|VALENCIA)(@POBCLI|=|SEDAVI)|(FUN-XXXX1)(FUN-XXXX2)|(FUN-YYYY1)(FUN-YYYY2))", "EJECUTA UNAS ACCIONES U OTRAS EN FUNCION DE UNAS CONDICIONES SOBRE VALORES DE TEXTOS")
        Carga_1_Funcion("(FUN-MAX-VALORN=@TOTDAC|@WTOT)", "DEVUELVE EL MAXIMO VALOR DE DOS NUMEROS")
        Carga_1_Funcion("(FUN-GRABA-FILA=)", "GRABA LA FILA DE UN BUCLE")

        ' The last registrations follow the same fixed-width pattern, "REDONDEADO" and
        ' "VARIACION%" both being 10 characters, so their name and argument slices line up like
        ' the rest.
        Carga_1_Funcion("(FUN-REDONDEADO=@VALOR|@REDONDEO)", "REDONDEA UNA CIFRA")
        Carga_1_Funcion("(FUN-VARIACION%=@VALOR|@PORCENTAJE)", "VARIA EN UN PORCENTAJE UNA CIFRA")
    End Sub
    ''' <summary>
    ''' Appends one catalogue row per call, deriving the name and parameter count from Ejemplo1
    ''' only; omitted examples and descriptions are stored as empty strings rather than DBNull, and
    ''' Funciones must already have its eight columns.
    ''' </summary>
    Private Sub Carga_1_Funcion(ByVal Ejemplo1 As String, ByVal Dejemplo1 As String, Optional ByVal Ejemplo2 As String = "", _
            Optional ByVal Dejemplo2 As String = "", Optional ByVal Ejemplo3 As String = "", Optional ByVal Dejemplo3 As String = "")

        Dim Wrows As DataRow
        Dim campos() As String

        Wrows = Funciones.NewRow

        ' With "(FUN-PROXIM-LIN=DAC)", taking 15 characters from position 2 gives
        ' "FUN-PROXIM-LIN=", the "=" included.
        Wrows.Item("FUNCION") = Mid(Ejemplo1, 2, 15)

        ' The argument text starts at position 16, the same "=" that ends the name, and runs to
        ' the end with the closing parenthesis: "(FUN-PROXIM-LIN=DAC)" gives "=DAC)" and
        ' "(FUN-NO-SIGUIEN=)" gives "=)"; asking Mid for Len characters past that point simply
        ' returns the rest.
        campos = Get_Campos(Mid(Ejemplo1, 16, Len(Ejemplo1)))
        ' A last piece equal to "...)" marks an open-ended argument list, as in
        ' "(FUN-CALCOPERAC=12|+|32|...)", and is recorded as 0 whatever the other pieces hold.
        If campos(UBound(campos)) = "...)" Then
            Wrows.Item("NPARAM") = 0
        Else
            ' An upper bound of 1 whose element 1 is exactly "=)" is treated as no parameters and
            ' recorded as 0; with any other element 1 the bound itself, 1, is stored.
            If UBound(campos) = 1 Then
                If campos(1) = "=)" Then
                    Wrows.Item("NPARAM") = 0
                Else
                    Wrows.Item("NPARAM") = UBound(campos)
                End If
            Else
                ' Any upper bound other than 1 is stored directly as the count, so NPARAM is
                ' whatever UBound reports for the pieces of the argument text.
                Wrows.Item("NPARAM") = UBound(campos)
            End If
        End If

        ' The full example strings are kept verbatim, parentheses and "FUN-" prefix included, next
        ' to the name sliced out of the first one.
        Wrows.Item("EJEM1") = Ejemplo1
        Wrows.Item("DEJEM1") = Dejemplo1
        Wrows.Item("EJEM2") = Ejemplo2
        Wrows.Item("DEJEM2") = Dejemplo2
        Wrows.Item("EJEM3") = Ejemplo3
        Wrows.Item("DEJEM3") = Dejemplo3
        ' Rows.Add appends at the end, keeping the registration order; the table built in
        ' Carga_Funciones has no primary key, so registering the same function twice would add a
        ' second row rather than replace the first.
        Funciones.Rows.Add(Wrows)

    End Sub
End Class
