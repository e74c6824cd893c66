Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Loads warrant rows into a DataTable named CCISWarrantFile. Every call is scoped by a
''' process-action charge key, plus either a process-action key or a nine-field pipe-delimited
''' string.
''' </summary>
Public Class dCCISWarrantSummonsCapiasDetail
    Inherits DataModuleCore

    Private _connectionString As String

    ''' <summary>
    ''' These are queryParams indices 0 to 8. The charge key is not among them; it arrives as its
    ''' own Int64 argument.
    ''' </summary>
    Private Const C_ProcessActionReasonCode As Integer = 0
    Private Const C_IssueDate As Integer = 1
    Private Const C_ExecuteDate As Integer = 2
    Private Const C_ExecuteStatusCode As Integer = 3
    Private Const C_CaseID As Integer = 4
    Private Const C_PartyJudgeID As Integer = 5
    ''' <summary>
    ''' Index 6 is CCISSequenceNumber and index 8 is InitialSequenceNumber. They bind to separate
    ''' parameters, so swapping them in the caller's string mismatches both without raising an
    ''' error.
    ''' </summary>
    Private Const C_CCISSequenceNumber As Integer = 6
    Private Const C_ProcessActionTypeID As Integer = 7
    Private Const C_InitialSequenceNumber As Integer = 8

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    Public Function GetDataTable(ByVal queryText As String, ByVal caseProcessActionID As Int64, ByVal caseProcessActionCaseChargeID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISWarrantFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CaseProcessActionID", SqlDbType.Int).Value = caseProcessActionID
            da.SelectCommand.Parameters.Add("@CaseProcessActionCaseChargeID", SqlDbType.Int).Value = caseProcessActionCaseChargeID

            da.Fill(result)

            cmd.Dispose()
            da.Dispose()

            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetDataTable(ByVal queryText As String, ByVal queryParams As String, ByVal CaseProcessActionCaseChargeID As Int64) As DataTable
        Dim params As String()
        params = queryParams.Split("|"c)

        Dim da As New SqlDataAdapter(queryText, _connectionString)
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProcessActionReasonCode", params(C_ProcessActionReasonCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@IssueDate", params(C_IssueDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ExecuteDate", params(C_ExecuteDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ExecuteStatusCode", params(C_ExecuteStatusCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CaseID", params(C_CaseID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@PartyJudgeID", params(C_PartyJudgeID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CCISSequenceNumber", params(C_CCISSequenceNumber))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProcessActionTypeID", params(C_ProcessActionTypeID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@InitialSequenceNumber", params(C_InitialSequenceNumber))
        ' Unlike the string fields, this key is bound directly with an explicit SqlDbType rather
        ' than through dCCIS.AddRecordParameter.
        da.SelectCommand.Parameters.Add("@CaseProcessActionCaseChargeID", SqlDbType.Int).Value = CaseProcessActionCaseChargeID

        Try
            Dim result As New DataTable("CCISWarrantFile")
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
