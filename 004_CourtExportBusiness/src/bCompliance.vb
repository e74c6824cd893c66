' Passes the D6 action and compliance ID to a dCompliance opened on the ConnectionString app
' setting, returning its result.
Imports Court.Export.Data

Public Class bCompliance

    ''' <summary>
    '''  Update the compliance
    ''' </summary>
    Public Shared Function UpdateCompliance(ByVal tcatsD6Action As Integer, ByVal caseComplianceID As Long) As Boolean
        Try
            Using data As New dCompliance(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                ' The connection object is disposed when this call returns or throws.
                Return data.UpdateCompliance(tcatsD6Action, caseComplianceID)
            End Using

        Catch ex As System.Exception
            Throw
        End Try

    End Function

End Class
