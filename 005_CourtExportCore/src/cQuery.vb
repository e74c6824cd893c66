''' <summary>
''' One stored tblQuery text, such as an export report query.
''' </summary>
Public Class cQuery
    Public Property QueryID As Integer
    Public Property QueryKey As String
    Public Property Description As String
    Public Property LongDescription As String
    Public Property QueryType As String
    Public Property QueryText As String
End Class

Public Class cQuerys
    Inherits List(Of cQuery)
End Class

''' <summary>
''' The QueryKey values of the stored queries that matched a key pattern.
''' </summary>
Public Class cQueryKeys
    Inherits List(Of String)
End Class
