' Reads the lookup entries of one group by opening a dLookup on the ConnectionString app setting,
' returning its result and disposing it on exit.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public NotInheritable Class bLookup

#Region " Data Access Methods "

    Public Shared Function GetLookups(ByVal lookupGroup As String) As cLookups

        Try
            Using data As New dLookup(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetLookups(lookupGroup)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
