''' <summary>
''' STAND-IN for the licence server that the program asks whether an installation's licence
''' covers a screen. The real server can't be had here, so this stand-in answers every question
''' with a refusal: no licence, key, setting or date makes it say yes. Screens it refuses open
''' disabled, as FR_MANT's load says.
''' </summary>
Public Module Servidor_Licencias

    ''' <summary>Whether licence Licencia (program category Categoria) covers screen Pantalla: always False.</summary>
    Public Function Pantalla_Con_Licencia(ByVal Licencia As String, ByVal Categoria As String, ByVal Pantalla As String) As Boolean
        Return False
    End Function

End Module
