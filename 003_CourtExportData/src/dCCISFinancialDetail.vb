Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Loads financial rows into a DataTable named CCISFinancialFile, either by one fee key or by a
''' case and charge pair passed as a single pipe-delimited string.
''' </summary>
Public Class dCCISFinancialDetail
    Inherits DataModuleCore

    Private _connectionString As String

    Private Const C_CaseID As Integer = 0
    Private Const C_CaseChargeID As Integer = 1

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    Public Function GetDataTable(ByVal queryText As String, ByVal caseFeeID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISFinancialFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CaseFeeID", SqlDbType.Int).Value = caseFeeID

            da.Fill(result)

            cmd.Dispose()
            da.Dispose()

            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Both values are passed on as raw strings through dCCIS.AddRecordParameter, unlike the typed
    ''' Int binding in the overload above.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal queryParams As String) As DataTable
        Dim params As String()
        params = queryParams.Split("|"c)

        Dim da As New SqlDataAdapter(queryText, _connectionString)
        dCCIS.AddRecordParameter(da.SelectCommand, "@CaseID", params(C_CaseID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CaseChargeID", params(C_CaseChargeID))

        Try
            Dim result As New DataTable("CCISFinancialFile")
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
