Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

Public Class dCCISAttorneyCrossRef
    Inherits DataModuleCore

    Private _connectionString As String

    Private Const C_CaseID As Integer = 0
    Private Const C_ClientPartyID As Integer = 1
    Private Const C_AttPartyID As Integer = 2
    Private Const C_CasePartySubType As Integer = 3
    Private Const C_CreateDate As Integer = 4
    Private Const C_DeactivateDate As Integer = 5

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    Public Function GetDataTable(ByVal queryText As String, ByVal casePartyID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISAttorneyCrossRefFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@CasePartyID", SqlDbType.Int).Value = casePartyID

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

        Dim sqlQueryText As String = queryText
        sqlQueryText = sqlQueryText.Replace("@CaseID", params(C_CaseID))
        sqlQueryText = sqlQueryText.Replace("@ClientPartyID", params(C_ClientPartyID))
        sqlQueryText = sqlQueryText.Replace("@AttPartyID", params(C_AttPartyID))
        sqlQueryText = sqlQueryText.Replace("@CasePartySubType", params(C_CasePartySubType))
        sqlQueryText = sqlQueryText.Replace("@CreateDate", params(C_CreateDate))
        sqlQueryText = sqlQueryText.Replace("@DeactivateDate", params(C_DeactivateDate))

        Try
            Dim result As New DataTable("CCISAttorneyCrossRefFile")
            Dim da As New SqlDataAdapter(sqlQueryText, _connectionString)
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
