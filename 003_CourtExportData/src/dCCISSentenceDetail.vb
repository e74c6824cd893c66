Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

Public Class dCCISSentenceDetail
    Inherits DataModuleCore

    Private _connectionString As String

    Private Const C_ChargePhase As Integer = 0
    Private Const C_InitialSequenceNumber As Integer = 1
    Private Const C_ProsecutorSequenceNumber As Integer = 2
    Private Const C_CourtSequenceNumber As Integer = 3
    Private Const C_SentenceStatus As Integer = 4
    Private Const C_SentenceImposedDate As Integer = 5
    Private Const C_SentenceEffectiveDate As Integer = 6
    Private Const C_ConfinementTypeCode As Integer = 7
    Private Const C_MinConfinementCode As Integer = 8
    Private Const C_OBTSMinConfinementYears As Integer = 9
    Private Const C_OBTSMinConfinementMonths As Integer = 10
    Private Const C_OBTSMinConfinementDays As Integer = 11
    Private Const C_MaxConfinementCode As Integer = 12
    Private Const C_OBTSMaxConfinementYears As Integer = 13
    Private Const C_OBTSMaxConfinementMonths As Integer = 14
    Private Const C_OBTSMaxConfinementDays As Integer = 15
    Private Const C_OBTSSuspendConfinementYears As Integer = 16
    Private Const C_OBTSSuspendConfinementMonths As Integer = 17
    Private Const C_OBTSSuspendConfinementDays As Integer = 18
    Private Const C_CreditTimeServedYears As Integer = 19
    Private Const C_CreditTimeServedMonths As Integer = 20
    Private Const C_CreditTimeServedDays As Integer = 21
    Private Const C_ProbationLengthCode As Integer = 22
    Private Const C_OBTSProbationLengthYears As Integer = 23
    Private Const C_OBTSProbationLengthMonths As Integer = 24
    Private Const C_OBTSProbationLengthDays As Integer = 25
    Private Const C_OBTSCommunityControlYears As Integer = 26
    Private Const C_OBTSCommunityControlMonths As Integer = 27
    Private Const C_OBTSCommunityControlDays As Integer = 28
    Private Const C_LicenseSuspendedCode As Integer = 29
    Private Const C_OBTSLicenseSuspendedYears As Integer = 30
    Private Const C_OBTSLicenseSuspendedMonths As Integer = 31
    Private Const C_OBTSLicenseSuspendedDays As Integer = 32
    Private Const C_OBTSDrugTraffickingTermYears As Integer = 33
    Private Const C_OBTSDrugTraffickingTermMonths As Integer = 34
    Private Const C_OBTSDrugTraffickingTermDays As Integer = 35
    Private Const C_DLRestrictedCode As Integer = 36
    Private Const C_LicenseRestrictedCode As Integer = 37
    Private Const C_OBTSLicenseRestrictedYears As Integer = 38
    Private Const C_OBTSLicenseRestrictedMonths As Integer = 39
    Private Const C_OBTSLicenseRestrictedDays As Integer = 40
    Private Const C_CaseID As Integer = 41
    Private Const C_SentencingJudgeID As Integer = 42
    Private Const C_ProbationTypeCode As Integer = 43

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    Public Function GetDataTable(ByVal queryText As String, ByVal caseChargeID As Int64) As DataTable
        Try
            Dim result As New DataTable("CCISSentenceFile")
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

    Public Function GetDataTable(ByVal queryText As String, ByVal queryParams As String) As DataTable
        Dim params As String()
        params = queryParams.Split("|"c)

        Dim sqlQueryText As String = queryText
        sqlQueryText = sqlQueryText.Replace("@ChargePhase", params(C_ChargePhase))
        sqlQueryText = sqlQueryText.Replace("@InitialSequenceNumber", params(C_InitialSequenceNumber))
        sqlQueryText = sqlQueryText.Replace("@ProsecutorSequenceNumber", params(C_ProsecutorSequenceNumber))
        sqlQueryText = sqlQueryText.Replace("@CourtSequenceNumber", params(C_CourtSequenceNumber))
        sqlQueryText = sqlQueryText.Replace("@SentenceStatus", params(C_SentenceStatus))
        sqlQueryText = sqlQueryText.Replace("@SentenceImposedDate", params(C_SentenceImposedDate))
        sqlQueryText = sqlQueryText.Replace("@SentenceEffectiveDate", params(C_SentenceEffectiveDate))
        sqlQueryText = sqlQueryText.Replace("@CaseID", params(C_CaseID))
        sqlQueryText = sqlQueryText.Replace("@ConfinementTypeCode", params(C_ConfinementTypeCode))
        sqlQueryText = sqlQueryText.Replace("@MinConfinementCode", params(C_MinConfinementCode))
        sqlQueryText = sqlQueryText.Replace("@OBTSMinConfinementYears", params(C_OBTSMinConfinementYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSMinConfinementMonths", params(C_OBTSMinConfinementMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSMinConfinementDays", params(C_OBTSMinConfinementDays))
        sqlQueryText = sqlQueryText.Replace("@MaxConfinementCode", params(C_MaxConfinementCode))
        sqlQueryText = sqlQueryText.Replace("@OBTSMaxConfinementYears", params(C_OBTSMaxConfinementYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSMaxConfinementMonths", params(C_OBTSMaxConfinementMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSMaxConfinementDays", params(C_OBTSMaxConfinementDays))
        sqlQueryText = sqlQueryText.Replace("@OBTSSuspendConfinementYears", params(C_OBTSSuspendConfinementYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSSuspendConfinementMonths", params(C_OBTSSuspendConfinementMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSSuspendConfinementDays", params(C_OBTSSuspendConfinementDays))
        sqlQueryText = sqlQueryText.Replace("@CreditTimeServedYears", params(C_CreditTimeServedYears))
        sqlQueryText = sqlQueryText.Replace("@CreditTimeServedMonths", params(C_CreditTimeServedMonths))
        sqlQueryText = sqlQueryText.Replace("@CreditTimeServedDays", params(C_CreditTimeServedDays))
        sqlQueryText = sqlQueryText.Replace("@ProbationLengthCode", params(C_ProbationLengthCode))
        sqlQueryText = sqlQueryText.Replace("@OBTSProbationLengthYears", params(C_OBTSProbationLengthYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSProbationLengthMonths", params(C_OBTSProbationLengthMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSProbationLengthDays", params(C_OBTSProbationLengthDays))
        sqlQueryText = sqlQueryText.Replace("@OBTSCommunityControlYears", params(C_OBTSCommunityControlYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSCommunityControlMonths", params(C_OBTSCommunityControlMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSCommunityControlDays", params(C_OBTSCommunityControlDays))
        sqlQueryText = sqlQueryText.Replace("@LicenseSuspendedCode", params(C_LicenseSuspendedCode))
        sqlQueryText = sqlQueryText.Replace("@OBTSLicenseSuspendedYears", params(C_OBTSLicenseSuspendedYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSLicenseSuspendedMonths", params(C_OBTSLicenseSuspendedMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSLicenseSuspendedDays", params(C_OBTSLicenseSuspendedDays))
        sqlQueryText = sqlQueryText.Replace("@OBTSDrugTraffickingTermYears", params(C_OBTSDrugTraffickingTermYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSDrugTraffickingTermMonths", params(C_OBTSDrugTraffickingTermMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSDrugTraffickingTermDays", params(C_OBTSDrugTraffickingTermDays))
        sqlQueryText = sqlQueryText.Replace("@DLRestrictedCode", params(C_DLRestrictedCode))
        sqlQueryText = sqlQueryText.Replace("@LicenseRestrictedCode", params(C_LicenseRestrictedCode))
        sqlQueryText = sqlQueryText.Replace("@OBTSLicenseRestrictedYears", params(C_OBTSLicenseRestrictedYears))
        sqlQueryText = sqlQueryText.Replace("@OBTSLicenseRestrictedMonths", params(C_OBTSLicenseRestrictedMonths))
        sqlQueryText = sqlQueryText.Replace("@OBTSLicenseRestrictedDays", params(C_OBTSLicenseRestrictedDays))
        sqlQueryText = sqlQueryText.Replace("@CaseID", params(C_CaseID))
        sqlQueryText = sqlQueryText.Replace("@SentencingJudgeID", params(C_SentencingJudgeID))
        sqlQueryText = sqlQueryText.Replace("@ProbationTypeCode", params(C_ProbationTypeCode))

        Try
            Dim result As New DataTable("CCISSentenceFile")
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
