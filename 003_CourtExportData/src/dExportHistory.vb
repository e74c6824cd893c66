Imports Court.Export.Core
Imports Database_Base_Class.Database

''' <summary>
''' Appends one log entry per call to tblExportHistory, supplying only the export type and the log
''' text.
''' </summary>
Public Class dExportHistory
    Inherits DataModuleCore
    Private Const _addExportHistory As String = "INSERT INTO tblExportHistory (ExportType,LogText) VALUES (@exportType,@logText);"

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' Returns True whenever the insert completes, whatever the affected count. Any failure
    ''' surfaces as the rethrown exception, never as False.
    ''' </summary>
    Public Function AddExportHistory(ByVal exportType As String, ByVal logText As String) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_addExportHistory)
                cmd.NewParameter.StringParameter("@exportType", exportType)
                cmd.NewParameter.StringParameter("@logText", logText)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
