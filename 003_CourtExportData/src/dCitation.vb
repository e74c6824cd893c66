Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Writes TCATS status columns on tblCitation, deletes citations, and clears the SendToTCATS flag
''' either across the whole table or for one citation.
''' </summary>
Public Class dCitation
    Inherits DataModuleCore
    Private Const _updateCitation As String = "UPDATE tblCitation SET TCATSLastID=@tcatsLastID,TCATSFlag=@tcatsFlag WHERE CitationID=@citationID"
    Private Const _updateDisposition As String = "UPDATE tblCitation SET TCATSDisposition=@tcatsDisposition WHERE CitationID=@citationID"
    Private Const _deleteCitation As String = "DELETE tblCitation WHERE CitationID=@citationID"
    ''' <summary>
    ''' In the table-wide form, every citation still marked SendToTCATS=1 with TCATSHasErrors=0 is
    ''' cleared, while rows that have errors keep the flag set.
    ''' </summary>
    Private Const _updateCitationSendToTCATSFlag As String = "UPDATE tblCitation SET SendToTCATS=0 WHERE TCATSHasErrors=0 AND SendToTCATS=1;"
    Private Const _updateCitationSendToTCATSFlagByCitationID As String = "UPDATE tblCitation SET SendToTCATS=0 WHERE CitationID=@CitationID AND TCATSHasErrors=0 AND SendToTCATS=1;"

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Sets TCATSLastID and TCATSFlag together in one UPDATE for the given citation. Returns True
    ''' only when ExecuteNonQuery reports a non-zero count.
    ''' </summary>
    Public Function UpdateCitation(ByVal tcatsLastID As Int64, ByVal tcatsFlag As Integer, ByVal citationID As Int64) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_updateCitation)
                cmd.NewParameter.Int64Parameter("@tcatsLastID", tcatsLastID)
                cmd.NewParameter.Int32Parameter("@tcatsFlag", tcatsFlag)
                cmd.NewParameter.Int64Parameter("@citationID", citationID)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes no key and can change many rows in one statement. True means at least one flagged,
    ''' error-free citation was cleared; False means none qualified.
    ''' </summary>
    Public Function UpdateCitationSendToTCATSFlag() As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_updateCitationSendToTCATSFlag)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Applies the same conditions as the table-wide form, limited to one CitationID. A citation
    ''' that has errors, or whose flag is already 0, returns False.
    ''' </summary>
    Public Function UpdateCitationSendToTCATSFlag(ByVal citationID As Int64) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_updateCitationSendToTCATSFlagByCitationID)
                cmd.NewParameter.Int64Parameter("@CitationID", citationID)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Changes only TCATSDisposition; TCATSLastID, TCATSFlag and SendToTCATS are left as they are.
    ''' </summary>
    Public Function UpdateDisposition(ByVal tcatsDisposition As Integer, ByVal citationID As Int64) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_updateDisposition)
                cmd.NewParameter.Int32Parameter("@tcatsDisposition", tcatsDisposition)
                cmd.NewParameter.Int64Parameter("@citationID", citationID)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the row outright. The result is True only when a row with that CitationID existed
    ''' and was deleted.
    ''' </summary>
    Public Function DeleteCitation(ByVal citationID As Int64) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_deleteCitation)
                cmd.NewParameter.Int64Parameter("@citationID", citationID)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reads every remaining row of the reader and wraps each CitationID column value in a new
    ''' cCitationID. A reader with no rows gives an empty cCitationIDs.
    ''' </summary>
    Private Function DataReaderToCitationIDs(ByVal reader As DataReader) As cCitationIDs
        Dim result As New cCitationIDs
        Try
            Dim citationID As cCitationID

            While reader.Read()
                citationID = New cCitationID
                citationID.ID = reader.ReadInt64("CitationID")

                result.Add(citationID)
            End While

            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
