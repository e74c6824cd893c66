''' <summary>
''' One tblAudit row as the audit load query returns it.
''' </summary>
Public Class cAudit
    Public Property AuditID As Int64
    Public Property SourceTableName As String
    Public Property ParentTableName As String
    Public Property SourceTableID As Int64
    Public Property ParentTableID As Int64
    Public Property Action As String
    Public Property OldXml As String
    Public Property NewXml As String
    Public Property Obts As Boolean
    Public Property CreateDate As DateTime
End Class

Public Class cAudits
    Inherits List(Of cAudit)
End Class
