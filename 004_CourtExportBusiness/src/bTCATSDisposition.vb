' Reads disposition lists and tables through a dTCATSDisposition opened per call on the
' ConnectionString app setting; catch blocks rethrow with a bare Throw, keeping the original stack
' trace.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public NotInheritable Class bTCATSDisposition

#Region " Data Access Methods "

    ''' <summary>
    ''' The optional flag defaults to False when callers omit it.
    ''' </summary>
    Public Shared Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs

        Try
            Using data As New dTCATSDisposition(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.LoadList(pbCivilTraffic)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Both arguments are forwarded untouched to dTCATSDisposition.GetDataTable.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal queryText As String, ByVal citationID As Long) As DataTable

        Try
            Using data As New dTCATSDisposition(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetDataTable(queryText, citationID)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
