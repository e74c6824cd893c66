' Finds case compliance records flagged for the TCATS D6 FOS interface and loads the data to send
' for each. LoadList returns their CaseComplianceID and TCATSD6Action, split between traffic cases
' and all other court types. GetDataTable then runs caller-supplied SQL for one CaseComplianceID
' through ADO.NET directly. The connection string is kept in a field because GetDataTable does not
' go through the base class commands.
Imports System.Data.SqlClient
Imports Court.Export.Core
Imports Database_Base_Class

Public Class dTCATSFOSD6
    Inherits Database.DataModuleCore
    ''' <summary>
    ''' Set once in the constructor. GetDataTable opens its own SqlClient connection with it.
    ''' </summary>
    Private _connectionString As String

#Region " SQLs "
    'Civil Cases Only (excludes Traffic Cases)
    Private Const _loadFOSD6InterfaceData As String = "SELECT DISTINCT cm.CaseComplianceID,cm.TCATSD6Action " & _
                                                    "FROM tblCase c WITH (NOLOCK)  INNER JOIN tblCaseCompliance cm WITH (NOLOCK) ON c.CaseID = cm.CaseID " & _
                                                    " WHERE cm.TCATSD6Action IN (1,3) AND cm.ComplianceAction = 'FOS' AND c.CourtTypeID<>(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
                                                    "ORDER BY cm.CaseComplianceID;"
    'Traffic Cases Only
    Private Const _loadTRFOSD6InterfaceData As String = "SELECT DISTINCT cm.CaseComplianceID,cm.TCATSD6Action " & _
                                                    "FROM tblCase c WITH (NOLOCK)  INNER JOIN tblCaseCompliance cm WITH (NOLOCK) ON c.CaseID = cm.CaseID " & _
                                                    " WHERE cm.TCATSD6Action IN (1,3) AND cm.ComplianceAction = 'FOS' AND c.CourtTypeID=(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
                                                    "ORDER BY cm.CaseComplianceID;"

#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' Gets the datatable for export/update.
    ''' </summary>
    ''' <returns>DataTable</returns>
    Public Function GetDataTable(ByVal queryText As String, ByVal caseComplianceID As Long) As DataTable

        Try

            Dim resultTable As New DataTable("TCATSD6FOS")
            Dim sqlAdapter As New SqlDataAdapter(queryText, _connectionString)
            ' The SQL passed in must reference @CaseComplianceID. The parameter is typed Int, so
            ' the Long value has to fit in 32 bits.
            sqlAdapter.SelectCommand.Parameters.Add("@CaseComplianceID", SqlDbType.Int).Value = caseComplianceID
            ' Fill opens and closes the connection itself, and the table is named TCATSD6FOS
            ' whatever the query returns.
            sqlAdapter.Fill(resultTable)
            sqlAdapter.Dispose()
            Return resultTable
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Gets the list for export/update.
    ''' </summary>
    ''' <returns>cTCATSIDs</returns>
    Public Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs
        Try
            ' True selects traffic-court cases, and False, the default, selects every other court
            ' type. Both lists keep only actions 1 and 3 with compliance action FOS.
            If pbCivilTraffic Then
                Using cmd As Database.DataCommand = NewSqlCommand(_loadTRFOSD6InterfaceData)
                    Using reader As Database.DataReader = cmd.ExecuteReader
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            Else
                Using cmd As Database.DataCommand = NewSqlCommand(_loadFOSD6InterfaceData)
                    Using reader As Database.DataReader = cmd.ExecuteReader
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function DataReaderToTCATSIDs(ByVal reader As Database.DataReader) As cTCATSIDs
        Dim tcatsIDs As New cTCATSIDs
        Try
            While reader.Read
                Dim tcatsID As New cTCATSID
                tcatsID.ID = reader.ReadInt64("CaseComplianceID")
                tcatsID.Action = reader.ReadInt32("TCATSD6Action")
                ' LastID and Disposition start at zero here because the query does not supply
                ' them.
                tcatsID.LastID = 0
                tcatsID.Disposition = 0

                tcatsIDs.Add(tcatsID)
            End While
            Return tcatsIDs
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
