''' <summary>
''' Text box of a screen built from the TXT table. Besides the TextBox itself it carries the row's
''' settings (name, type, format, links, actions, colours ...) that the screen code reads back.
''' </summary>
Public Class MiTextbox
    Inherits System.Windows.Forms.TextBox

    Public Property Nombre As String = ""
    Public Caption As String = ""
    Public Lis As String = ""
    Public Tip As String = ""
    Public Formato As String = ""
    Public Max As Integer
    Public Txt As String = ""
    Public Acd As String = ""
    Public Aca As String = ""
    Public Ace As String = ""
    Public Acm As String = ""
    Public Act As String = ""
    Public Ant As String = ""
    Public Sig As String = ""
    Public Miv As String = ""
    Public Mav As String = ""
    Public Opt As String = ""
    Public Property En1 As String = ""
    Public En2 As String = ""
    Public Property En3 As String = ""
    Public En4 As String = ""
    Public Wi1 As String = ""
    Public Wi2 As String = ""
    Public Def As String = ""
    Public Cal As String = ""
    Public Rep As String = ""
    Public Bus As String = ""
    Public Con As String = ""
    Public Col As String = ""
    Public Cle As String = ""
    Public Cof As String = ""
    Public Cld As String = ""
    Public Cfd As String = ""
    Public Ord As String = ""
    Public Fno As String = ""
    Public Fti As String = ""
    Public Fta As Single
    Public TabOrd As Integer
    Public VisSN As Boolean
    Public VisSNX As String = ""
    ' Index in MCua of the radio group that this text feeds; empty when it feeds none.
    Public Cua As String = ""
    Public CambiadoEnable As Boolean
    Public Amed As Object

End Class
