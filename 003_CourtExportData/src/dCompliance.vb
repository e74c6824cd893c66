Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Records a TCATS D6 action value on one row of tblCaseCompliance.
''' </summary>
Public Class dCompliance
    Inherits DataModuleCore
    Private Const _updateCompliance As String = "UPDATE tblCaseCompliance SET TCATSD6Action=@tcatsD6Action WHERE CaseComplianceID=@caseComplianceID"

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Writes tcatsD6Action into TCATSD6Action for the given caseComplianceID. Returns True only
    ''' when ExecuteNonQuery reports a non-zero count, so an unmatched key gives False rather than
    ''' an error.
    ''' </summary>
    Public Function UpdateCompliance(ByVal tcatsD6Action As Integer, ByVal caseComplianceID As Int64) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_updateCompliance)
                cmd.NewParameter.Int32Parameter("@tcatsD6Action", tcatsD6Action)
                cmd.NewParameter.Int64Parameter("@caseComplianceID", caseComplianceID)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
End Class
