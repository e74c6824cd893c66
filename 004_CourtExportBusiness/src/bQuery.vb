' Fetches queries and query keys through a dQuery built per call from the ConnectionString app
' setting and disposed when the Using block exits.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public Class bQuery

#Region " Data Access Methods "

    Public Shared Function GetQuery(ByVal queryType As String, ByVal queryKey As String) As cQuerys

        Try
            Using data As New dQuery(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetQuery(queryType, queryKey)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Shared Function GetQueryKeys(ByVal queryType As String, ByVal queryKey As String) As cQueryKeys

        Try
            Using data As New dQuery(ConfigurationManager.AppSettings("ConnectionString"))
                ' Trims the key and appends the '%' wildcard, so ' AB ' becomes 'AB%'; a Nothing
                ' key throws here before the data layer is reached.
                Return data.GetQueryKeys(queryType, queryKey.Trim & "%")
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
