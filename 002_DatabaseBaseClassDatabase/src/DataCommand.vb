Imports System.Data.SqlClient

''' <summary>
''' One SQL text on its own open connection. Parameters are added through NewParameter, and the
''' Execute methods run the text.
''' </summary>
Public Class DataCommand
    Implements IDisposable

    Private m_connection As SqlConnection
    Private m_command As SqlCommand

    Public Sub New(ByVal connection As SqlConnection, ByVal commandText As String)
        m_connection = connection
        m_command = New SqlCommand(commandText, connection)
        m_connection.Open()
    End Sub

    ''' <summary>
    ''' Each call gives a builder that appends one more parameter to this command.
    ''' </summary>
    Public ReadOnly Property NewParameter() As DataParameter
        Get
            Return New DataParameter(m_command)
        End Get
    End Property

    Public Function ExecuteReader() As DataReader
        Return New DataReader(m_command).Execute()
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return m_command.ExecuteNonQuery()
    End Function

    Public Function ExecuteScalar() As Object
        Return m_command.ExecuteScalar()
    End Function

    ''' <summary>
    ''' No result row, as after an UPDATE, and NULL both read as 0.
    ''' </summary>
    Public Function ExecuteScalarInt() As Integer
        Return CInt(ExecuteScalarInt64())
    End Function

    Public Function ExecuteScalarInt64() As Long
        Dim result As Object = m_command.ExecuteScalar()
        If result Is Nothing OrElse Convert.IsDBNull(result) Then Return 0
        Return Convert.ToInt64(result)
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        m_command.Dispose()
        m_connection.Dispose()
    End Sub

End Class
