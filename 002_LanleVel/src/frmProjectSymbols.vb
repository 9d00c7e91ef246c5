''' <summary>
''' The same data-folder form as frmProjectSpec, inheriting its controls and handlers.
''' </summary>
Public Class frmProjectSymbols
   Inherits frmProjectSpec

End Class
