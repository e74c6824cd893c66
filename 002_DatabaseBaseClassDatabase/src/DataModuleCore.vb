Imports System.Data.SqlClient

''' <summary>
''' Base class of every data class. It keeps the connection string and hands out commands, each
''' on a connection of its own.
''' </summary>
Public Class DataModuleCore
    Implements IDisposable

    Private m_connectionString As String

    Public Sub New(ByVal connectionString As String)
        m_connectionString = connectionString
    End Sub

    ''' <summary>
    ''' The command owns its open connection; disposing the command closes both.
    ''' </summary>
    Public Function NewSqlCommand(ByVal commandText As String) As DataCommand
        Return New DataCommand(New SqlConnection(m_connectionString), commandText)
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
