''' <summary>
''' One catalog, or with CatId 0 one enterprise's data files, to download and import.
''' </summary>
Public Class PMCatalog
    Public Property EntId As ULong
    Public Property CatId As ULong
    Public Property EntCode As String
    Public Property EntName As String
    Public Property CatCode As String
    Public Property CatName As String
    Public Property Version As String
End Class
