Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Loads sentence rows into a DataTable named CCISSentenceFile, either by one charge key or by a
''' 44-field pipe-delimited string whose fields each become a named query parameter.
''' </summary>
Public Class dCCISSentenceDetail
    Inherits DataModuleCore

    Private _connectionString As String

    ''' <summary>
    ''' These are indices 0 through 43 of the split queryParams string. The caller must join values
    ''' in exactly this order, because a shifted field binds to the wrong parameter name without any
    ''' error.
    ''' </summary>
    Private Const C_ChargePhase As Integer = 0
    ''' <summary>
    ''' Three sequence numbers follow the charge phase, named for the initial, prosecutor and court
    ''' entries in turn.
    ''' </summary>
    Private Const C_InitialSequenceNumber As Integer = 1
    Private Const C_ProsecutorSequenceNumber As Integer = 2
    Private Const C_CourtSequenceNumber As Integer = 3
    Private Const C_SentenceStatus As Integer = 4
    ''' <summary>
    ''' The two date fields at indices 5 and 6 reach the command as raw text; this class does not
    ''' parse them.
    ''' </summary>
    Private Const C_SentenceImposedDate As Integer = 5
    Private Const C_SentenceEffectiveDate As Integer = 6
    Private Const C_ConfinementTypeCode As Integer = 7
    ''' <summary>
    ''' Most duration groups are a code followed by year, month and day fields. Minimum confinement,
    ''' for example, is the code at 8, then years, months and days at 9, 10 and 11, and maximum
    ''' confinement repeats that shape at 12 to 15.
    ''' </summary>
    Private Const C_MinConfinementCode As Integer = 8
    Private Const C_OBTSMinConfinementYears As Integer = 9
    Private Const C_OBTSMinConfinementMonths As Integer = 10
    Private Const C_OBTSMinConfinementDays As Integer = 11
    Private Const C_MaxConfinementCode As Integer = 12
    Private Const C_OBTSMaxConfinementYears As Integer = 13
    Private Const C_OBTSMaxConfinementMonths As Integer = 14
    Private Const C_OBTSMaxConfinementDays As Integer = 15
    ''' <summary>
    ''' The suspended-confinement group (16 to 18) and the credit-time-served group (19 to 21) have
    ''' no code field, only years, months and days.
    ''' </summary>
    Private Const C_OBTSSuspendConfinementYears As Integer = 16
    Private Const C_OBTSSuspendConfinementMonths As Integer = 17
    Private Const C_OBTSSuspendConfinementDays As Integer = 18
    Private Const C_CreditTimeServedYears As Integer = 19
    Private Const C_CreditTimeServedMonths As Integer = 20
    Private Const C_CreditTimeServedDays As Integer = 21
    ''' <summary>
    ''' Probation length keeps the code-then-three-parts shape at 22 to 25, while community control
    ''' at 26 to 28 has only the three parts.
    ''' </summary>
    Private Const C_ProbationLengthCode As Integer = 22
    Private Const C_OBTSProbationLengthYears As Integer = 23
    Private Const C_OBTSProbationLengthMonths As Integer = 24
    Private Const C_OBTSProbationLengthDays As Integer = 25
    Private Const C_OBTSCommunityControlYears As Integer = 26
    Private Const C_OBTSCommunityControlMonths As Integer = 27
    Private Const C_OBTSCommunityControlDays As Integer = 28
    ''' <summary>
    ''' License suspension is the code at 29 with parts at 30 to 32. The drug trafficking term at 33
    ''' to 35 has no code.
    ''' </summary>
    Private Const C_LicenseSuspendedCode As Integer = 29
    Private Const C_OBTSLicenseSuspendedYears As Integer = 30
    Private Const C_OBTSLicenseSuspendedMonths As Integer = 31
    Private Const C_OBTSLicenseSuspendedDays As Integer = 32
    Private Const C_OBTSDrugTraffickingTermYears As Integer = 33
    Private Const C_OBTSDrugTraffickingTermMonths As Integer = 34
    Private Const C_OBTSDrugTraffickingTermDays As Integer = 35
    ''' <summary>
    ''' Two restriction codes sit back to back at 36 and 37, ahead of the restricted-license years,
    ''' months and days at 38 to 40.
    ''' </summary>
    Private Const C_DLRestrictedCode As Integer = 36
    Private Const C_LicenseRestrictedCode As Integer = 37
    Private Const C_OBTSLicenseRestrictedYears As Integer = 38
    Private Const C_OBTSLicenseRestrictedMonths As Integer = 39
    Private Const C_OBTSLicenseRestrictedDays As Integer = 40
    ''' <summary>
    ''' CaseID, the sentencing judge and the probation type come last, at 41 to 43, after every
    ''' duration field.
    ''' </summary>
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

    ''' <summary>
    ''' Needs at least 44 pipe-separated pieces. A value ending in a pipe still yields a final empty
    ''' entry, and that entry counts toward the 44. Any pieces past index 43 are ignored.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal queryParams As String) As DataTable
        Dim params As String()
        params = queryParams.Split("|"c)

        Dim da As New SqlDataAdapter(queryText, _connectionString)
        ' SqlClient binds named parameters by name, so adding them in an order other than the
        ' index order (as with @CaseID below) does not change which placeholder receives which
        ' value.
        dCCIS.AddRecordParameter(da.SelectCommand, "@ChargePhase", params(C_ChargePhase))
        dCCIS.AddRecordParameter(da.SelectCommand, "@InitialSequenceNumber", params(C_InitialSequenceNumber))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProsecutorSequenceNumber", params(C_ProsecutorSequenceNumber))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CourtSequenceNumber", params(C_CourtSequenceNumber))
        dCCIS.AddRecordParameter(da.SelectCommand, "@SentenceStatus", params(C_SentenceStatus))
        dCCIS.AddRecordParameter(da.SelectCommand, "@SentenceImposedDate", params(C_SentenceImposedDate))
        dCCIS.AddRecordParameter(da.SelectCommand, "@SentenceEffectiveDate", params(C_SentenceEffectiveDate))
        ' @CaseID reads index 41 early in the sequence. A string with fewer than 42 pieces
        ' therefore throws here, after seven parameters have already been added to the command.
        dCCIS.AddRecordParameter(da.SelectCommand, "@CaseID", params(C_CaseID))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ConfinementTypeCode", params(C_ConfinementTypeCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@MinConfinementCode", params(C_MinConfinementCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSMinConfinementYears", params(C_OBTSMinConfinementYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSMinConfinementMonths", params(C_OBTSMinConfinementMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSMinConfinementDays", params(C_OBTSMinConfinementDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@MaxConfinementCode", params(C_MaxConfinementCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSMaxConfinementYears", params(C_OBTSMaxConfinementYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSMaxConfinementMonths", params(C_OBTSMaxConfinementMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSMaxConfinementDays", params(C_OBTSMaxConfinementDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSSuspendConfinementYears", params(C_OBTSSuspendConfinementYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSSuspendConfinementMonths", params(C_OBTSSuspendConfinementMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSSuspendConfinementDays", params(C_OBTSSuspendConfinementDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CreditTimeServedYears", params(C_CreditTimeServedYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CreditTimeServedMonths", params(C_CreditTimeServedMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@CreditTimeServedDays", params(C_CreditTimeServedDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProbationLengthCode", params(C_ProbationLengthCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSProbationLengthYears", params(C_OBTSProbationLengthYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSProbationLengthMonths", params(C_OBTSProbationLengthMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSProbationLengthDays", params(C_OBTSProbationLengthDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSCommunityControlYears", params(C_OBTSCommunityControlYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSCommunityControlMonths", params(C_OBTSCommunityControlMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSCommunityControlDays", params(C_OBTSCommunityControlDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@LicenseSuspendedCode", params(C_LicenseSuspendedCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSLicenseSuspendedYears", params(C_OBTSLicenseSuspendedYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSLicenseSuspendedMonths", params(C_OBTSLicenseSuspendedMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSLicenseSuspendedDays", params(C_OBTSLicenseSuspendedDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSDrugTraffickingTermYears", params(C_OBTSDrugTraffickingTermYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSDrugTraffickingTermMonths", params(C_OBTSDrugTraffickingTermMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSDrugTraffickingTermDays", params(C_OBTSDrugTraffickingTermDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@DLRestrictedCode", params(C_DLRestrictedCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@LicenseRestrictedCode", params(C_LicenseRestrictedCode))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSLicenseRestrictedYears", params(C_OBTSLicenseRestrictedYears))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSLicenseRestrictedMonths", params(C_OBTSLicenseRestrictedMonths))
        dCCIS.AddRecordParameter(da.SelectCommand, "@OBTSLicenseRestrictedDays", params(C_OBTSLicenseRestrictedDays))
        dCCIS.AddRecordParameter(da.SelectCommand, "@SentencingJudgeID", params(C_SentencingJudgeID))
        ' A string of exactly 42 pieces gets past @CaseID but fails on @SentencingJudgeID; a
        ' string of 43 pieces fails here on @ProbationTypeCode.
        dCCIS.AddRecordParameter(da.SelectCommand, "@ProbationTypeCode", params(C_ProbationTypeCode))

        Try
            Dim result As New DataTable("CCISSentenceFile")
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
