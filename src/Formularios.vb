''' <summary>
''' One slot of the registry of open screens (Comun_Publico.Forms): the screen's name, its state
''' (set by Cambia_Estado_Pantalla: "-" browsing, "M" adding or modifying, "X" closed) and the
''' FR_MANT that shows it.
''' </summary>
Public Class Formulario
    Public Nombre As String
    Public Estado As String = ""
    Public Panta As FR_MANT
End Class

''' <summary>
''' The registry of open screens. Slots are numbered from 1 (slot 1 is the first screen opened,
''' the start screen); the number of a slot is the screen's IdPantalla. Forms(i) and Forms.Item(i)
''' give the slot, and UBound(Forms) the highest slot in use.
''' </summary>
Public Class Formularios
    Private ReadOnly Slots As New List(Of Formulario) From {New Formulario}

    Default Public ReadOnly Property Item(ByVal Indice As Integer) As Formulario
        Get
            Return Slots(Indice)
        End Get
    End Property

    ''' <summary>Takes a free slot (one whose screen closed) or a new one and returns its number.</summary>
    Public Function Nuevo(ByVal Nombre As String) As Short
        Dim I As Integer
        For I = 1 To Slots.Count - 1
            If Slots(I).Panta Is Nothing OrElse Slots(I).Estado = "X" Then Exit For
        Next
        If I = Slots.Count Then Slots.Add(New Formulario)
        Slots(I).Nombre = Nombre
        Slots(I).Estado = "-"
        Slots(I).Panta = Nothing
        Return CShort(I)
    End Function

    Public Shared Widening Operator CType(ByVal Registro As Formularios) As Array
        Return Registro.Slots.ToArray()
    End Operator
End Class
