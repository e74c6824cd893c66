Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Reads progress docket rows into a DataTable named CCISProgressDocketFile, either by one case
''' docket ID or by the fields of a pipe-delimited record.
''' </summary>
Public Class dCCISProgressDocketDetail
    Inherits DataModuleCore

    Private _connectionString As String

    ''' <summary>
    ''' These are the field positions in the pipe-delimited record that the second overload splits.
    ''' Each field is bound to the query parameter of the same name.
    ''' </summary>
    Private Const C_CaseID As Integer = 0
    Private Const C_CCISSequenceNumber As Integer = 1
    Private Const C_DocketDate As Integer = 2
    Private Const C_DocketCodeID As Integer = 3
    Private Const C_CreateDate As Integer = 4

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The Int64 docket ID is bound as a SQL int, so it must fit in 32 bits. Fill opens and closes
    ''' the adapter's own connection, and errors are rethrown unchanged.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal caseDocketID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISProgressDocketFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CaseDocketID", SqlDbType.Int).Value = caseDocketID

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
        dCCIS.AddRecordParameter(da.SelectCommand, "@CCISSequenceNumber", params(C_CCISSequenceNumber))
        dCCIS.AddRecordParameter(da.SelectCommand, "@DocketDate", params(C_DocketDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@DocketCodeID", params(C_DocketCodeID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CreateDate", params(C_CreateDate))
        ' The delete form keeps the stored WHERE; the deleted docket has no ID left to bind.
        da.SelectCommand.Parameters.Add("@CaseDocketID", SqlDbType.Int).Value = 0

        Try
            Dim result As New DataTable("CCISProgressDocketFile")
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
