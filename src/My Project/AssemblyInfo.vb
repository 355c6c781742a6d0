Imports System.Runtime.CompilerServices

' The modules of the program (Comun_Publico, Datos ...) are Friend; the tests reach them.
<Assembly: InternalsVisibleTo("Meltavia.Tests")>
