''' <summary>
''' One tblLookup code with its description.
''' </summary>
Public Class cLookup
    Public Property Code As String
    Public Property Description As String
End Class

Public Class cLookups
    Inherits List(Of cLookup)
End Class
