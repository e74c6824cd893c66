Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Reads case reopen history rows into a DataTable named CCISReopenDateHistoryFile, either by one
''' case reopen ID or by the fields of a pipe-delimited record.
''' </summary>
Public Class dCCISCaseReopenDateHistory
    Inherits DataModuleCore

    Private _connectionString As String

    ''' <summary>
    ''' These are the field positions in the pipe-delimited record that the second overload splits.
    ''' Each field is bound to the parameter of the same name.
    ''' </summary>
    Private Const C_CaseID As Integer = 0
    Private Const C_ReopenDate As Integer = 1
    Private Const C_ReopenReason As Integer = 2
    Private Const C_ReopenCloseDate As Integer = 3

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The Int64 reopen ID is bound as a SQL int, so it must fit in 32 bits. Fill opens and closes
    ''' the adapter's own connection, and errors are rethrown unchanged.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal caseReopenID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISReopenDateHistoryFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CaseReopenID", SqlDbType.Int).Value = caseReopenID

            da.Fill(result)

            cmd.Dispose()
            da.Dispose()

            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetDataTable(ByVal queryText As String, ByVal queryParams As String) As DataTable
        Dim params As String()
        params = queryParams.Split("|"c)

        Dim da As New SqlDataAdapter(queryText, _connectionString)
        dCCIS.AddRecordParameter(da.SelectCommand, "@CaseID", params(C_CaseID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ReopenDate", params(C_ReopenDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ReopenReason", params(C_ReopenReason))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ReopenCloseDate", params(C_ReopenCloseDate))

        Try
            Dim result As New DataTable("CCISReopenDateHistoryFile")
            Dim cmd As SqlCommand = da.SelectCommand
            da.Fill(result)

            cmd.Dispose()
            da.Dispose()

            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
