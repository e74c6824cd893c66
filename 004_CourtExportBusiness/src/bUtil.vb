' Obtains dates from the data layer rather than the local clock, opening a dUtil per call on the
' ConnectionString app setting.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public Class bUtil

#Region " Data Access Methods "

    Public Shared Function GetCurrentDate() As Date

        Try
            Using data As New dUtil(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetCurrentDate()
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' No date arithmetic happens here; the result is whatever dUtil.GetPreviousDate returns for
    ''' currentDate.
    ''' </summary>
    Public Shared Function GetPreviousDate(ByVal currentDate As Date) As Date

        Try
            Using data As New dUtil(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetPreviousDate(currentDate)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
