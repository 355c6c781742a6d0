''' <summary>
''' Button of a screen built from the BOT table, or a company button of the start form. It carries
''' the row's settings (name, link, actions, enable rule, password, colours, font ...).
''' </summary>
Public Class MiButton
    Inherits System.Windows.Forms.Button

    Public Nombre As String = ""
    Public Caption As String = ""
    Public Enl As String = ""
    Public Ac1 As String = ""
    Public Acc As String = ""
    Public Act As String = ""
    Public Cam As String = ""
    Public Pas As String = ""
    Public Def As String = ""
    Public Ord As String = ""
    Public Col As String = ""
    Public Cof As String = ""
    Public Fno As String = ""
    Public Fti As String = ""
    Public Fta As Single
    Public TabOrd As Integer
    Public VisSN As Boolean
    Public Amed As Object
    Public Datos As String = ""
    Public OtrasAcc As String = ""

End Class
