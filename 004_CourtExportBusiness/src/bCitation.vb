' Static pass-throughs that expose the citation updates and the delete to callers. Each method
' reads the ConnectionString app setting, opens its own dCitation for a single call, and returns
' that call's Boolean. No state is kept between calls, and none of the methods depends on another
' having run first. Exceptions are rethrown unchanged.
Imports Court.Export.Data

Public Class bCitation

    ''' <summary>
    '''  Update the Citation table
    ''' </summary>
    Public Shared Function UpdateCitation(ByVal tcatsLastID As Long, ByVal tcatsFlag As Integer, ByVal citationID As Long) As Boolean
        Try
            ' The Using block disposes the data object even when the call throws, so no connection
            ' stays open between calls.
            Using data As New dCitation(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                Return data.UpdateCitation(tcatsLastID, tcatsFlag, citationID)
            End Using

        Catch ex As System.Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' This overload passes no citation ID, so the data layer alone decides which rows it changes.
    ''' </summary>
    Public Shared Function UpdateCitationSendToTCATSFlag() As Boolean
        Try
            Using data As New dCitation(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                Return data.UpdateCitationSendToTCATSFlag()
            End Using

        Catch ex As System.Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' This overload passes one citationID, so the flag change is scoped by that ID in the data
    ''' layer.
    ''' </summary>
    Public Shared Function UpdateCitationSendToTCATSFlag(ByVal citationID As Long) As Boolean
        Try
            Using data As New dCitation(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                Return data.UpdateCitationSendToTCATSFlag(citationID)
            End Using

        Catch ex As System.Exception
            Throw
        End Try

    End Function

    Public Shared Function UpdateDisposition(ByVal tcatsDisposition As Integer, ByVal citationID As Long) As Boolean
        Try
            Using data As New dCitation(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                Return data.UpdateDisposition(tcatsDisposition, citationID)
            End Using

        Catch ex As System.Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The Boolean comes straight from dCitation, so its meaning is set by the data layer.
    ''' </summary>
    Public Shared Function DeleteCitation(ByVal citationID As Long) As Boolean
        Try
            Using data As New dCitation(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                Return data.DeleteCitation(citationID)
            End Using

        Catch ex As System.Exception
            Throw
        End Try
    End Function

End Class
