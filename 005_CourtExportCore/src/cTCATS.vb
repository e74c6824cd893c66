''' <summary>
''' One tblTCATS row: a record written to a TCATS file.
''' </summary>
Public Class cTCATS
    Public Property TCATSID As Int64
    Public Property FileName As String
    Public Property FileType As String
    Public Property FileVersion As String
    Public Property SourceTableID As Int64
    Public Property ExportRecord As String
    Public Property CreateDate As DateTime
End Class

''' <summary>
''' A citation or compliance row pending for TCATS, with its TCATS state.
''' </summary>
Public Class cTCATSID
    Public Property ID As Int64
    Public Property Action As Integer
    Public Property LastID As Int64
    Public Property Disposition As Integer
End Class

Public Class cTCATSIDs
    Inherits List(Of cTCATSID)
End Class

Public Class cCitationID
    Public Property ID As Int64
End Class

Public Class cCitationIDs
    Inherits List(Of cCitationID)
End Class
