Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Fetches charge rows into a DataTable named CCISChargeFile, either by one charge key or by a
''' pipe-delimited string of eleven field values that the caller's query matches against.
''' </summary>
Public Class dCCISChargesDetail
    Inherits DataModuleCore

    Private _connectionString As String

    ''' <summary>
    ''' Positions of each field inside the pipe-delimited queryParams string of the second
    ''' GetDataTable. The caller must join the values in this same order, because nothing here
    ''' checks which value landed in which slot.
    ''' </summary>
    Private Const C_ArrestDate As Integer = 0
    Private Const C_OffenseDate As Integer = 1
    Private Const C_ProsecutorFinalAction As Integer = 2
    Private Const C_ProsecutorFinalDecisionDate As Integer = 3
    Private Const C_CourtDecisionDate As Integer = 4
    Private Const C_CourtActionTaken As Integer = 5
    Private Const C_TrialType As Integer = 6
    Private Const C_CaseID As Integer = 7
    Private Const C_InitialStatuteID As Integer = 8
    Private Const C_ProsecutorStatuteID As Integer = 9
    ''' <summary>
    ''' The highest index is 10, so queryParams must split into at least eleven pieces or a lookup
    ''' throws IndexOutOfRangeException. Any pieces beyond the eleventh are ignored.
    ''' </summary>
    Private Const C_CourtStatuteID As Integer = 10

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    Public Function GetDataTable(ByVal queryText As String, ByVal caseChargeID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISChargeFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CaseChargeID", SqlDbType.Int).Value = caseChargeID

            da.Fill(result)

            cmd.Dispose()
            da.Dispose()

            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Split keeps empty fields, so "a||c" yields three entries with an empty middle one. Each raw
    ''' string goes to dCCIS.AddRecordParameter unchanged, and this class does no conversion of its
    ''' own.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal queryParams As String) As DataTable
        Dim params As String()
        params = queryParams.Split("|"c)

        ' Parameters are added before the Try, so a queryParams string with too few pieces fails
        ' before Fill ever reaches the database.
        Dim da As New SqlDataAdapter(queryText, _connectionString)
        dCCIS.AddRecordParameter(da.SelectCommand, "@ArrestDate", params(C_ArrestDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OffenseDate", params(C_OffenseDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProsecutorFinalAction", params(C_ProsecutorFinalAction))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProsecutorFinalDecisionDate", params(C_ProsecutorFinalDecisionDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CourtDecisionDate", params(C_CourtDecisionDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CourtActionTaken", params(C_CourtActionTaken))
        dCCIS.AddRecordParameter(da.SelectCommand, "@TrialType", params(C_TrialType))
        ' @CaseID sits at index 7, between the trial type and the three statute keys, not at the
        ' start of the string.
        dCCIS.AddRecordParameter(da.SelectCommand, "@CaseID", params(C_CaseID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@InitialStatuteID", params(C_InitialStatuteID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProsecutorStatuteID", params(C_ProsecutorStatuteID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CourtStatuteID", params(C_CourtStatuteID))

        Try
            Dim result As New DataTable("CCISChargeFile")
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
