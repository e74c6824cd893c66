Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Reads judge assignment history rows into a DataTable named CCISJudgeHistoryFile, either by one
''' assignment history ID or by the fields of a pipe-delimited record.
''' </summary>
Public Class dCCISJudgeHistoryFile
    Inherits DataModuleCore

    Private _connectionString As String

    ''' <summary>
    ''' These are the field positions in the pipe-delimited record that the second overload splits.
    ''' Each field is bound to the query parameter of the same name.
    ''' </summary>
    Private Const C_CaseID As Integer = 0
    Private Const C_JudgeID As Integer = 1
    Private Const C_AssignedDate As Integer = 2
    Private Const C_CreateDate As Integer = 3
    Private Const C_UnassignedDate As Integer = 4

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The Int64 history ID is bound as a SQL int, so it must fit in 32 bits. Fill opens and closes
    ''' the adapter's own connection.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal caseJudgeAssignmentHistoryID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISJudgeHistoryFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CaseJudgeAssignmentHistoryID", SqlDbType.Int).Value = caseJudgeAssignmentHistoryID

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
        dCCIS.AddRecordParameter(da.SelectCommand, "@JudgeID", params(C_JudgeID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@AssignedDate", params(C_AssignedDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CreateDate", params(C_CreateDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@UnassignedDate", params(C_UnassignedDate))

        Try
            Dim result As New DataTable("CCISJudgeHistoryFile")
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
