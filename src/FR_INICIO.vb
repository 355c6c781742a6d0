' Holds the fields and control references for a Windows Forms form. The controls include user and
' password text boxes, digit buttons 0 to 9 with a delete button, arrow-style buttons, a
' password-visibility check box, an open-file dialog and an image list. The constructor runs
' InitializeComponent, and Dispose releases the components container only when disposing is true,
' then always calls the base Form.
Partial Public Class FR_INICIO
    Inherits System.Windows.Forms.Form

    Dim MarX, MarY As Short
    Dim Inicial As String
    Dim Primera_Carga, No_Enter As Boolean
    ''' <summary>
    ''' Declared without a size, so it is Nothing until it is assigned or ReDim'd, and indexing it
    ''' before then throws.
    ''' </summary>
    Dim Favoritos() As String 'vettore in cui verranno memorizzate le stringe
    ''' <summary>
    ''' As a form-level field, its value persists between method calls instead of resetting.
    ''' </summary>
    Dim i As Integer 'Indice di posizione
    Dim Conexión_erronea As Boolean
    Dim Iniciando As Boolean

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LblUSU As System.Windows.Forms.Label
    Friend WithEvents LblPAS As System.Windows.Forms.Label
    Friend WithEvents USUARIO As System.Windows.Forms.TextBox
    Friend WithEvents PASSWORD As System.Windows.Forms.TextBox
    Friend WithEvents Buscar_Empresa As System.Windows.Forms.Button
    Friend WithEvents CreaConn As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents DIG7 As System.Windows.Forms.Button
    ''' <summary>
    ''' Declared without WithEvents, so Handles clauses cannot bind to its events and handlers must
    ''' be attached with AddHandler.
    ''' </summary>
    Private Boton1 As MiButton
    Friend WithEvents DIG8 As System.Windows.Forms.Button
    Friend WithEvents DIG9 As System.Windows.Forms.Button
    Friend WithEvents DIG6 As System.Windows.Forms.Button
    Friend WithEvents DIG5 As System.Windows.Forms.Button
    Friend WithEvents DIG4 As System.Windows.Forms.Button
    Friend WithEvents DIG3 As System.Windows.Forms.Button
    Friend WithEvents DIG2 As System.Windows.Forms.Button
    Friend WithEvents DIG1 As System.Windows.Forms.Button
    Friend WithEvents DIG0 As System.Windows.Forms.Button
    Friend WithEvents BORDIG As System.Windows.Forms.Button

    Dim Ultimo_Texto As String
    Dim PantaOriginalX, PantaOriginalY As Integer

    Friend WithEvents VerPassword As System.Windows.Forms.CheckBox
    Friend WithEvents AZAbajo As System.Windows.Forms.Button
    Friend WithEvents AZArriba As System.Windows.Forms.Button
    Friend WithEvents AZDerecha As System.Windows.Forms.Button
    Friend WithEvents AZIzquierda As System.Windows.Forms.Button
    Friend WithEvents Izquierda As System.Windows.Forms.Button
    Friend WithEvents AZBorra As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Friend WithEvents BuscaEmpresa As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Iconos As System.Windows.Forms.ImageList

    ''' <summary>
    ''' WithEvents control fields stay Nothing until InitializeComponent assigns them, so any code
    ''' that uses the controls must run after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Skips the container when it was never created. It also skips it when disposing is False,
        ' the finalizer path, where other managed objects must not be touched.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs in both cases so the base Form always releases its own resources.
        MyBase.Dispose(disposing)
    End Sub

End Class
