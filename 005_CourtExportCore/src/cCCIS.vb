''' <summary>
''' One staged tblCCIS30 row: a record waiting to be exported under its report type.
''' </summary>
Public Class cCCIS

    ''' <summary>
    ''' The numbers are stored in tblCCIS30.UpdateType and must match bExportCCIS.CCISUpdateType.
    ''' </summary>
    Public Enum CCISUpdateType As Integer
        Add = 1
        Update = 2
        Delete = 3
    End Enum

    Public Property CCISID As Int64
    Public Property FileType As String
    Public Property FileCode As String
    Public Property SourceTableID As Int64
    Public Property ParentTableName As String
    Public Property ParentTableID As Int64
    Public Property UpdateType As Integer
    Public Property RecordKey As String
    Public Property SortDateTime As DateTime
    Public Property ExportRecord As String
    Public Property CreateDate As DateTime
End Class

Public Class cCCISs
    Inherits List(Of cCCIS)
End Class
