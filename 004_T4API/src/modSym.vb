''' <summary>
''' Adds no members of its own; everything comes from T4Definitions.NativeMethods.
''' </summary>
Public Class modSym
   Inherits T4Definitions.NativeMethods

End Class
