Imports System.Runtime.CompilerServices

' The tests reach the running form through My.Forms, as the program's own classes do.
<Assembly: InternalsVisibleTo("BrasaVik.Tests")>
