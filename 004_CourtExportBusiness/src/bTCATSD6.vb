' Reads D6 lists and tables through a dTCATSD6 built per call from the ConnectionString app
' setting and disposed when each Using block exits.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public NotInheritable Class bTCATSD6

#Region " Data Access Methods "

    ''' <summary>
    ''' Omitting pbCivilTraffic sends False to dTCATSD6.LoadList.
    ''' </summary>
    Public Shared Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs

        Try
            Using data As New dTCATSD6(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.LoadList(pbCivilTraffic)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The caller's queryText is handed to the data layer with citationID, and the returned
    ''' DataTable goes back as is.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal queryText As String, ByVal citationID As Long) As DataTable

        Try
            Using data As New dTCATSD6(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetDataTable(queryText, citationID)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
