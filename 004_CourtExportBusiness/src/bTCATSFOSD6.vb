' Reads FOSD6 lists and tables via a dTCATSFOSD6 created per call from the ConnectionString app
' setting and disposed on return, so calls share no data object.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public NotInheritable Class bTCATSFOSD6

#Region " Data Access Methods "

    ''' <summary>
    ''' pbCivilTraffic is False unless the caller passes True.
    ''' </summary>
    Public Shared Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs

        Try
            Using data As New dTCATSFOSD6(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.LoadList(pbCivilTraffic)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' queryText and citationID reach the data layer unchanged.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal queryText As String, ByVal citationID As Long) As DataTable

        Try
            Using data As New dTCATSFOSD6(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetDataTable(queryText, citationID)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
