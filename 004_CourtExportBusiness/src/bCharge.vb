' Sends one charge update to the data layer through a dCharge opened on the ConnectionString app
' setting.
Imports Court.Export.Data

Public Class bCharge

    ''' <summary>
    '''  Update the charge
    ''' </summary>
    ''' <param name="caseChargeID"></param>
    Public Shared Function UpdateCharge(ByVal caseChargeID As Long) As Boolean
        Try
            Using data As New dCharge(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
                Return data.UpdateCharge(caseChargeID)
            End Using

        Catch ex As System.Exception
            ' Rethrows the original exception unchanged for the caller to handle.
            Throw
        End Try

    End Function

End Class
