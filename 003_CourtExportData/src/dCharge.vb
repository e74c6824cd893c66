Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Detaches a case charge from its citation by setting the charge's CitationID to 0 in
''' tblCaseCharge.
''' </summary>
Public Class dCharge
    Inherits DataModuleCore
    Private Const _updateCharge As String = "UPDATE tblCaseCharge SET CitationID=0 WHERE CaseChargeID=@caseChargeID"

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns whether ExecuteNonQuery reported a non-zero count, so a caseChargeID that matches no
    ''' row yields False rather than an exception.
    ''' </summary>
    Public Function UpdateCharge(ByVal caseChargeID As Int64) As Boolean
        Try
            Using cmd As DataCommand = NewSqlCommand(_updateCharge)
                cmd.NewParameter.Int64Parameter("@caseChargeID", caseChargeID)
                Return cmd.ExecuteNonQuery <> 0
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
