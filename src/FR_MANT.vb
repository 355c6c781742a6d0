#Region " IMPORT "

Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.ServiceProcess
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.Mail
Imports WinSCP
Imports System.Management
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

#End Region

Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


#Region " VARIABLES "

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handler can touch controls
    ''' directly. A new tick cannot start while a previous handler is still running.
    ''' </summary>
    Dim Reloj As System.Windows.Forms.Timer
    Dim Ejecutando_Acciones_Reloj As Boolean
    Dim Esperando_RS232 As Boolean
    ''' <summary>
    ''' Given explicitly, although a Boolean field already starts as False.
    ''' </summary>
    Dim Haz_Acciones_Reloj As Boolean = False
    Dim Acciones_Temporizador As String
    ''' <summary>
    ''' Nothing until a port is assigned, so every use must allow for Nothing. SerialPort raises its
    ''' events on a worker thread, unlike Reloj, so control access from them needs Invoke.
    ''' </summary>
    Dim com1 As System.IO.Ports.SerialPort = Nothing

    Dim Loc As Point 'Ubicación de la pantalla
    Dim Cnn As String 'Cadena de Conexión
    ''' <summary>
    ''' ReadOnly fixes only the reference. Items can still be added and removed, and the collection
    ''' cannot be replaced with a new one.
    ''' </summary>
    Private ReadOnly ITxt As New Collection    'Colección de enlace Acciones contra Textbox
    Dim MBot() As MiButton 'Vector con los Buttons
    Private ReadOnly IBot As New Collection    'Colección       "     "        Botones    "  "
    Dim MCua() As MiGroupBox 'Vector con los GroupBox
    Private ReadOnly ICua As New Collection    'Colección       "     "          "        "  "
    Dim MOpt() As MiRadioButton 'Vector con los RadioButton
    Private ReadOnly IOpt As New Collection    'Colección       "     "             "         "  "
    Dim Fas_Bot() As Short 'Vector que indica fase en que puede estar un botón
    Dim MLbl() As MiLabel 'Vector con los Label
    Private ReadOnly ILbl As New Collection    'Colección       "     "          "        "  "
    Dim MCom() As MiCombo 'Vector con los Combos
    Private ReadOnly ICom As New Collection    'Colección       "     "          "        "  "
    Dim MIma() As PictureBox
    Dim IndexIma() As Integer
    Dim TpvIma() As Image 'Vector con las Imagenes
    Public LblMenBraletro1 As MiLabel
    Public LblMenBraletro2 As MiLabel

    Private Cal As System.Windows.Forms.MonthCalendar
    Public Ultimo_Boton As String 'Último Botón clickeado
    Public Ultimo_Texto_Animado As String 'Último Texto animado
    Public Ultimo_Label_Animado As String 'Último Label animado
    Public Ultima_Cond_Crystal As String
    Public Ultima_Cond_Sql As String
    Dim MiPanel As System.Windows.Forms.Panel
    Public Tabs As Short 'Número de tabulaciones (pestañas)
    Dim TabPag As TabPage 'Tabulación
    Dim Campos_Str As String 'Cadena de Campos Concatenados
    Dim Campos_Lista As String
    Dim CamposNse() As String  'Campos que salen en la select
    Dim CamposLis() As String  'Campos que salen en la lista listview en vez de lista datagrid
    Dim Acciones_Cambio() As String 'Acciones que hay que hacer en cambio de valor
    Dim Ultima_Row_Lista As Integer 'Última fila seleccionada en la Lista
    Dim Lista As MiDataGrid 'DataGrid de Lista
    Dim ListaDs As New DataSet 'DataSet de la Lista
    Dim Fics_Selec As String
    Dim Cols_Selec As String
    Dim Cond_Selec As String
    Dim Orde_Selec As String

    Dim Ultima_Row_Grid() As Integer 'Última fila seleccionada en los Grid
    Dim Posicion_Row_Grid() As Integer
    Dim Campos_Grid() As DataTable 'Tabla de Campos de cada Grid
    Dim GridDs() As DataSet 'Vector de DataSets correspondiente a los Grids
    Public Gi As New Collection 'Colección de Grids
    Dim Grid_Modif() As Boolean 'Indica si se ha modificado la lína de grid
    Dim Grid_Insert() As Boolean 'Indica si puede insertar lineas
    Dim Grid_Editable() As Boolean 'Indica si el grid es o no editable
    Dim Grid_Borrable() As Boolean 'Indica si se pueden o no borrar líneas
    Dim Grid_Busqueda() As Boolean
    Dim Ultimo_Campo_Clave_Grid() As String 'Indica el último campo clave del grid (para no poder editarlo si se ha seleccionado en la SQL)
    Dim Grids_Con_Botones As String 'Lista de grids con botones
    Dim Grid_Tab() As String 'Tab en que se encuentra cada grid
    Dim Cancelando_Boton As Boolean 'Indica si se está cancelando un botón
    Dim Cancelando_Detalle As Boolean 'Indica si se está cancelando grabar datos de Detalle (no ones1)
    Dim Creando_Nueva_linea As Boolean 'Indica si se está creando una nueva línea
    Dim Actualizando_Cuadro As Boolean 'Indica si se está actualizando los datos de un campo a partir de los datos de otro campo
    Dim Existiendo_Clave As Boolean 'Indica si ya existe la clave
    Dim Saliendo As Boolean 'Indica si estoy cerrando la pantalla
    Dim Punto_Coma As Boolean 'Indica si se está pulsando punto y/o coma (pad por ejemplo) en lugar de pulsar borrar
    Dim Estaba_En_Lista As Boolean 'Para discriminar control para cuando se sale de la lista
    Dim Estaba_En_Campo_Grid As Boolean 'Para discriminar control para cuando se sale de un grid
    Dim Ha_Pulsado_F4 As Boolean 'Para no dejar desplegar un COMBO 
    Dim Procesando_Envio As Boolean 'Si se está enviando la transacción (para no atender siguientes envíos)
    Dim Procesando_AbrFrm As Boolean 'Si se está abriendo pantalla
    Dim Procesando_AtaFrm As Boolean
    Dim Activando_Pantalla As Boolean
    Dim No_Te_Salgas As Boolean
    Dim No_Te_Salgas2 As Boolean
    Dim Cancela_Bot As Boolean
    Dim No_Hagas_Activated As Boolean 'No dejar entrar en Activated al borrar Mensaje de error
    Dim No_Hagas_Enlaza As Boolean
    Dim Ha_Enfocado_Txt_En_Acciones As Boolean
    Dim Ha_Enfocado_Txt_En_Txt_Acd As Boolean
    Dim Procesando_Txt_Acd As Boolean
    Dim Nueva_Linea As Boolean
    Dim Modificando_Linea As Boolean
    Dim Tab_Cambiado_Acciones As Boolean
    Dim Cancela_Accion As Boolean
    Dim Cancela_Gr As Boolean
    Dim Ha_Sido_Cancela_Gr As Boolean
    Dim Borrando_Grid As Boolean
    Dim Borrando_Linea_Grid As Boolean
    Dim Permite_ActivaTab_Teclado As Boolean
    Dim Ha_Procesado_Tecla As Boolean
    Dim Sin_Licencia As Boolean
    Dim Haciendo_CancelaBot_Previo As Boolean
    Dim OverWriteMode As Boolean
    Dim Activando_Primer_Campo_Grid As Boolean
    Dim Textos_En_Pestaña1 As Boolean
    Dim Pantalla_Limpia As Boolean
    Dim Cambiando_de_Tab As Boolean
    Dim Cancelando As Boolean
    Dim Quitar_Reloj_AlSalir As Boolean
    Dim Preguntando_Passowrd_Boton As Boolean
    Public Grabando_Datos As Boolean
    Public Grabando_Grids As Boolean
    Dim Last_Calendar_Click As Long
    Dim Cuando_Ha_Borrado As DateTime
    Dim Loc_Formulas As String
    Dim Documento_Avisado As String
    Dim Ultima_Lista As String
    Dim Ultimo_Aviso_DOC As String
    Dim Cogiendo_Foco_De As String
    Dim Cond_Total_Sql As String
    Dim Sistema_Paint2_Comm_Envio As String
    Dim Sistema_Paint2_Comm_Pantalla_Acciones As String

    Dim Cuadros As DataTable
    Private ReadOnly AyudaCtr As New System.Windows.Forms.HelpProvider
    Dim Mensaje_Ayuda As String
    Dim iMensaje_Ayuda As Short
    ''' <summary>
    ''' The $ suffix declares each of these as String, with no As clause.
    ''' </summary>
    Dim ColorL_Disable$, ColorF_Disable$, ColorL_Enable$, ColorF_Enable$
    Dim Colores_Listas$
    Dim Acc_AbrFrm_Pendientes As String
    Dim Pantalla_Abierta_Por As String
    Dim Ultima_Select As String
    Dim Si_Va_A As String
    Dim Debe_Ir_A As String
    Dim Dt_Mk As DataSet 'Situación del Registro en Tab de MKT
    ''' <summary>
    ''' Both are String through the $ suffix. They are Public, so other classes can read and change
    ''' the main file name.
    ''' </summary>
    Public Fic$, Fic_Logicos$  'Fichero principal de la pantalla
    Dim No_Listafocus As Boolean
    Dim Permite_Insertar_Linea As Boolean
    Dim Automatico As Boolean
    Dim No_Canceles As Boolean
    Dim Abriendo_Pantalla_Modal As Boolean
    Dim Procesando_Txt_Acd_Nombre As String
    Dim Ultimo_Campo_Clave As String
#End Region

#Region " VARIABLES PROPIAS DEL FORMULARIO "

    Dim TitFrm As String 'Titulo
    Dim Fi1Frm As String 'Fichero 1
    Dim Fi2Frm As String 'Fichero 2
    Dim Primera_Carga As Boolean
    Dim Haciendo_Scr_Defecto As Boolean
    Dim Disablando As Boolean
    Dim Cargando As Boolean
    Dim Pantalla As String
    Dim IdPantalla As Short
    Dim Tamx As Short
    Dim Tamy As Short
    Dim Editando_NumGrid As Short
    Dim Ha_Grabado As Boolean
    Dim No_Mensaje_Linea_Ok As Boolean
    Dim Hay_Reloj As Boolean
    Dim Tab_Lista As Short
    Dim Datos_ok As Boolean
    Dim Datos_ant As Boolean
    Dim Desactiva_TextChange As Boolean
    Dim Desactiva_Acciones_Cambios As Boolean
    Dim Acumula_Cambios As Boolean
    Dim Copiando_Dt_Mk As Boolean
    Dim Otra_Pasada As Boolean
    Dim Procesando_Acciones As Boolean
    Dim Procesando_Comm_Pantalla_Acciones As Boolean
    Dim Fila_Frm() As DataRow
    Dim Loc_Envio As String
    Dim Loc_Acciones As String
    Dim Select_Actual As String
    Dim Cond_Total As String
    Dim Ultimo_Txt_Clickeado As String
    Dim Texto_Tecleado As String
    Dim Last_Texto_Tecleado As String
    Dim Defecto_Enlazados_Cambiados As String
    Dim Textos_Deshabilitados_Enlaza As String
    Dim Listas_Ordenadas As String
    Dim Last_OrderBy As String
    Dim Deshabilita_Cambio_Grid As Boolean
    Dim Es_Alta As Boolean
    Dim Es_Modi As Boolean
    Dim Enviando As Boolean
    Dim Enviable As Boolean
    Dim Buscando As Boolean
    Dim Aceptando As Boolean
    Dim Deshabilita_Edicion As Boolean
    Dim Habilitando_Aceptar As Boolean
    Dim Imprimiendo As Boolean
    Dim TabOcultos As String
    Dim Resultado_Bot As String 'Resultado de la ejecucion del botón
    ''' <summary>
    ''' Starts empty, with no columns defined.
    ''' </summary>
    Dim Teclas As New DataTable 'Array de Teclas con sus correspondientes botones
    Dim No_Enfoque As Boolean
    Dim No_Enfoque1 As Boolean
    Dim No_CambiaTab As Boolean
    Dim Pru_Accion As String
    Dim coll As System.Windows.Forms.DataGridTableStyle 'Contiene la coleccion de datagridcolumns
    Dim MiScrollBar As VScrollBar
    ''' <summary>
    ''' Created when the form object is built, before InitializeComponent runs, and not added to
    ''' Controls here.
    ''' </summary>
    Public MiRtf As New System.Windows.Forms.RichTextBox
    Dim CampoRtf As String
    Dim Botones As DataTable  'Botones de la Pantalla
    Dim Ind_Imp As Short
    Dim Ind_Im1 As Short
    Dim Ind_Im2 As Short
    Dim Ind_Bus As Short
    Dim Ind_Ace As Short
    Dim Ind_Can As Short 'Posición de los botones sistema en Datatable de Botones
    Dim Ind_Pri As Short
    Dim Ind_Ant As Short
    Dim Ind_Sig As Short
    Dim Ind_Ult As Short
    Dim Ind_Alt As Short
    Dim Ind_Baj As Short
    Dim Ind_Mod As Short
    Dim Ind_Gra As Short
    Dim Ind_Env As Short
    Dim Ind_Ayu As Short
    Dim Ind_Sal As Short
    Dim PesoEstable As Boolean        ' Indica si el peso se ha estabilizado
    Dim DebePasarPorCero As Boolean        ' Indica si el peso debe pasar por cero primero
    Dim PantaOriginalX As Double 'Tamaño X
    Dim PantaOriginalY As Double 'Tamaño Y
    Dim FormFontSize As Double
    Dim TxtFontSize As Double
    Dim LblFontSize As Double
    Dim CuaFontSize As Double
    Dim TabFontSize As Double
    Dim GridFontSize As Double
    Dim ListaPrinFontSize As Double
    Dim Last_Hora_Actividad As DateTime
    Dim Last_Hora_Verifactu As DateTime
    Private FirmaPicture As PictureBox
    ''' <summary>
    ''' Int16 holds -32768 to 32767. Assigning a coordinate outside that range raises
    ''' OverflowException, because Visual Basic checks integer conversions by default.
    ''' </summary>
    Private Firmar_lastx, Firmar_lasty As Int16
    Private Firmar_bit As Bitmap
    Private Firmar_mdown As Boolean
    Private Firma_Linea1 As String
    Private Firma_Linea2 As String
    Private Firma_Linea3 As String
    Dim WValtara As New Valtara
#End Region

    ''' <summary>
    ''' After construction only the field initialisers and the two designer boxes exist. The control
    ''' arrays such as MTxt, MBot and Grid are still Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Dispose reemplaza a Dispose del formulario para limpiar la lista de componentes.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed objects are released only on an explicit Dispose. On the finalizer path they may
        ' already be collected and must not be touched.
        If disposing Then
            ' Guards the case where Dispose runs before InitializeComponent has created the
            ' container.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            ' The screen state is reported only on an explicit Dispose, never from the finalizer.
            ' It runs after the container is disposed, so ToolTip1 is already released here. Msg1
            ' and Msg2 are not in the container and still exist at this point.
            Version7.Cambia_Estado_Pantalla(IdPantalla, "X")
        End If
        ' Called whatever the value of disposing, and last, so the base form still releases its
        ' own window resources after the cleanup above.
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' Msg1 and Msg2 sit side by side at y 264, 20 high, ending at 284 inside the 309 client
    ''' height. Msg1 spans x 8 to 264, Msg2 starts at 272 after an 8 pixel gap and ends at 528
    ''' inside the 576 client width. Moving one box means moving the other to keep the gap.
    ''' </summary>
    Friend WithEvents Msg1 As System.Windows.Forms.TextBox
    Friend WithEvents Msg2 As System.Windows.Forms.TextBox

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Msg1 = New System.Windows.Forms.TextBox()
        Me.Msg2 = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'Msg1
        '
        Me.Msg1.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Msg1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Msg1.Location = New System.Drawing.Point(8, 264)
        Me.Msg1.Name = "Msg1"
        Me.Msg1.Size = New System.Drawing.Size(256, 20)
        Me.Msg1.TabIndex = 0
        Me.Msg1.Text = ""
        '
        'Msg2
        '
        Me.Msg2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Msg2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Msg2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Msg2.Location = New System.Drawing.Point(272, 264)
        Me.Msg2.Name = "Msg2"
        Me.Msg2.Size = New System.Drawing.Size(256, 20)
        Me.Msg2.TabIndex = 1
        Me.Msg2.Text = ""
        '
        'FR_MANT
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(576, 309)
        Me.Controls.Add(Me.Msg2)
        Me.Controls.Add(Me.Msg1)
        Me.KeyPreview = True
        Me.Name = "FR_MANT"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MANTENIMIENTO"
        Me.ResumeLayout(False)

    End Sub

End Class
