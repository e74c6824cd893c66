' Reads which court records are waiting to be sent to TCATS and returns them as cTCATSIDs lists
' holding a key, an action, a last ID and a disposition. Three data modules share one pattern.
' LoadList runs one of two fixed queries, one for civil traffic ('TR') courts and one for all
' other courts, and DataReaderToTCATSIDs turns each row into a cTCATSID. dTCATSCitation picks
' citations by TCATSFlag, dTCATSDisposition picks them by TCATSDisposition, and dTCATSD6 picks
' case compliance rows. GetDataTable in each class runs caller-supplied SQL with a single ID
' parameter on its own adapter, and dUtil gives the database server's current and previous dates.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Database_Base_Class
Imports Court.Export.Core
Imports Court.Export

''' <summary>
''' Chooses citations by their TCATSFlag. Each row of the chosen query becomes one cTCATSID, and the
''' list follows CitationID order.
''' </summary>
Public Class dTCATSCitation
    Inherits Database.DataModuleCore

#Region " Variables "

    ''' <summary>
    ''' Kept apart from the base class because GetDataTable builds its own SqlDataAdapter from this
    ''' string rather than using NewSqlCommand.
    ''' </summary>
    Private _connectionString As String

#End Region

#Region " Queries "

    ''' <summary>
    ''' Returns citations for every court type except 'TR'. The mirror query below returns only
    ''' 'TR'. DISTINCT returns a citation once however many tblCaseCharge rows name it. WITH
    ''' (NOLOCK) also lets uncommitted rows through.
    ''' </summary>
    Private Const _loadCitationByDateRange As String = _
        "SELECT DISTINCT ci.CitationID,ci.TCATSFlag,ci.TCATSLastID,ci.TCATSDisposition " & _
        "FROM tblCase c WITH (NOLOCK) " & _
        "INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON c.CaseID=cc.CaseID " & _
        "INNER JOIN tblCitation ci WITH (NOLOCK) ON c.CaseID= ci.CaseID AND cc.CitationID= ci.CitationID " & _
        "WHERE ci.TCATSFlag IN (1,2,3,4) AND ci.TCATSHasErrors = 0 " & _
        "AND ci.SendToTCATS = 1 " & _
        "AND c.CourtTypeID<>(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
        "ORDER BY ci.CitationID;"
    ''' <summary>
    ''' If tblCourtType has no 'TR' row, the subquery yields NULL. Both = and &lt;&gt; are then
    ''' unknown, so neither query returns any row. If there is more than one 'TR' row, SQL Server
    ''' raises an error, because a subquery used in a comparison must return a single value.
    ''' </summary>
    Private Const _loadTRCitationByDateRange As String = _
        "SELECT DISTINCT ci.CitationID,ci.TCATSFlag,ci.TCATSLastID,ci.TCATSDisposition " & _
        "FROM tblCase c WITH (NOLOCK) " & _
        "INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON c.CaseID=cc.CaseID " & _
        "INNER JOIN tblCitation ci WITH (NOLOCK) ON c.CaseID= ci.CaseID AND cc.CitationID= ci.CitationID " & _
        "WHERE ci.TCATSFlag IN (1,2,3,4) AND ci.TCATSHasErrors = 0 " & _
        "AND ci.SendToTCATS = 1 " & _
        "AND c.CourtTypeID=(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
        "ORDER BY ci.CitationID;"

#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
        _connectionString = connectionString
    End Sub

    Public Function GetDataTable(ByVal queryText As String, ByVal citationID As Int64) As DataTable
        Try
            Dim dt As New DataTable("TCATSCitation")
            Dim da As New SqlClient.SqlDataAdapter(queryText, _connectionString)
            With da.SelectCommand
                .Parameters.Add("@CitationID", SqlDbType.Int).Value = citationID
            End With
            da.Fill(dt)
            da.Dispose()
            Return dt
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace, so this Try adds no handling of
            ' its own.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' When pbCivilTraffic is True, only citations on 'TR' court cases are returned; when it is
    ''' False (the default), all other court types are returned. The two calls therefore split the
    ''' eligible citations without overlap. The whole list is built before the Using blocks dispose
    ''' the reader and the command.
    ''' </summary>
    Public Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs
        Try
            If pbCivilTraffic Then
                Using cmd As Database.DataCommand = NewSqlCommand(_loadTRCitationByDateRange)
                    Using reader As Database.DataReader = cmd.ExecuteReader()
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            Else
                Using cmd As Database.DataCommand = NewSqlCommand(_loadCitationByDateRange)
                    Using reader As Database.DataReader = cmd.ExecuteReader()
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads until the reader is exhausted, so an empty result gives an empty cTCATSIDs rather than
    ''' Nothing. The column names used here must match the SELECT list of whichever query was run.
    ''' </summary>
    Private Function DataReaderToTCATSIDs(ByVal reader As Database.DataReader) As cTCATSIDs
        Dim ids As New cTCATSIDs()
        Try
            While reader.Read()
                Dim id As New cTCATSID()
                id.ID = reader.ReadInt64("CitationID")
                id.Action = reader.ReadInt32("TCATSFlag")
                id.LastID = reader.ReadInt64("TCATSLastID")
                id.Disposition = reader.ReadInt32("TCATSDisposition")
                ids.Add(id)
            End While

            Return ids
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class

''' <summary>
''' Works like dTCATSCitation, but the IDs it returns are CaseComplianceID values, not citation IDs.
''' </summary>
Public Class dTCATSD6
    Inherits Database.DataModuleCore

#Region " Variables "

    Private _connectionString As String

#End Region

#Region " Queries "

    ''' <summary>
    ''' Selects compliance rows with TCATSD6Action 1 or 3 on cases that have at least one citation
    ''' with no errors and SendToTCATS set. Rows whose ComplianceAction is NULL also drop out,
    ''' because &lt;&gt; 'FOS' is unknown for NULL. DISTINCT matters here: a case with two charges,
    ''' each naming an eligible citation, joins to two rows per compliance row, and DISTINCT
    ''' collapses them to one.
    ''' </summary>
    Private Const _loadD6InterfaceData As String = _
        "SELECT DISTINCT cm.CaseComplianceID,cm.TCATSD6Action " & _
        "FROM tblCase c WITH (NOLOCK) " & _
        "INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON c.CaseID=cc.CaseID " & _
        "INNER JOIN tblCitation ci WITH (NOLOCK) ON c.CaseID= ci.CaseID AND cc.CitationID= ci.CitationID " & _
        "INNER JOIN tblCaseCompliance cm WITH (NOLOCK) ON c.CaseID = cm.CaseID " & _
        "WHERE cm.TCATSD6Action IN (1,3) AND cm.ComplianceAction <> 'FOS' " & _
        "AND ci.TCATSHasErrors = 0 AND ci.SendToTCATS = 1 " & _
        "AND c.CourtTypeID<>(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
        "ORDER BY cm.CaseComplianceID;"
    Private Const _loadTRD6InterfaceData As String = _
        "SELECT DISTINCT cm.CaseComplianceID,cm.TCATSD6Action " & _
        "FROM tblCase c WITH (NOLOCK) " & _
        "INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON c.CaseID=cc.CaseID " & _
        "INNER JOIN tblCitation ci WITH (NOLOCK) ON c.CaseID= ci.CaseID AND cc.CitationID= ci.CitationID " & _
        "INNER JOIN tblCaseCompliance cm WITH (NOLOCK) ON c.CaseID = cm.CaseID " & _
        "WHERE cm.TCATSD6Action IN (1,3) AND cm.ComplianceAction <> 'FOS' " & _
        "AND ci.TCATSHasErrors = 0 AND ci.SendToTCATS = 1 " & _
        "AND c.CourtTypeID=(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
        "ORDER BY cm.CaseComplianceID;"

#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
        _connectionString = connectionString
    End Sub

    Public Function GetDataTable(ByVal queryText As String, ByVal caseComplianceID As Int64) As DataTable
        Try
            Dim dt As New DataTable("TCATSD6")
            Dim da As New SqlClient.SqlDataAdapter(queryText, _connectionString)
            With da.SelectCommand
                .Parameters.Add("@CaseComplianceID", SqlDbType.Int).Value = caseComplianceID
            End With
            da.Fill(dt)
            da.Dispose()
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' pbCivilTraffic chooses between the 'TR' query and the all-other-courts query, as in
    ''' dTCATSCitation.
    ''' </summary>
    Public Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs
        Try
            If pbCivilTraffic Then
                Using cmd As Database.DataCommand = NewSqlCommand(_loadTRD6InterfaceData)
                    Using reader As Database.DataReader = cmd.ExecuteReader()
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            Else
                Using cmd As Database.DataCommand = NewSqlCommand(_loadD6InterfaceData)
                    Using reader As Database.DataReader = cmd.ExecuteReader()
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    
    Private Function DataReaderToTCATSIDs(ByVal reader As Database.DataReader) As cTCATSIDs
        Dim ids As New cTCATSIDs()
        Try
            While reader.Read()
                Dim id As New cTCATSID()
                id.ID = reader.ReadInt64("CaseComplianceID")
                id.Action = reader.ReadInt32("TCATSD6Action")
                ' The D6 queries select no last-ID or disposition columns, so these fields are set
                ' to zero rather than read.
                id.LastID = 0
                id.Disposition = 0
                ids.Add(id)
            End While

            Return ids
        Catch ex As Exception
            Throw
        End Try
    End Function
    
End Class

''' <summary>
''' Chooses citations whose TCATSDisposition is 1 or 3, with no filter on TCATSFlag. A citation
''' whose flag is 1 to 4 and whose disposition is 1 or 3 therefore appears both here and in
''' dTCATSCitation's list.
''' </summary>
Public Class dTCATSDisposition
    Inherits Database.DataModuleCore

#Region " Variables "

    Private _connectionString As String

#End Region

#Region " Queries "

    Private Const _loadDispositionInterfaceData As String = _
        "SELECT DISTINCT ci.CitationID,ci.TCATSFlag,ci.TCATSLastID,ci.TCATSDisposition " & _
        "FROM tblCase c WITH (NOLOCK) " & _
        "INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON c.CaseID=cc.CaseID " & _
        "INNER JOIN tblCitation ci WITH (NOLOCK) ON c.CaseID= ci.CaseID AND cc.CitationID= ci.CitationID " & _
        "WHERE ci.TCATSDisposition IN (1,3) AND ci.TCATSHasErrors = 0 " & _
        "AND ci.SendToTCATS = 1 " & _
        "AND c.CourtTypeID<>(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
        "ORDER BY ci.CitationID;"
    Private Const _loadTRDispositionInterfaceData As String = _
        "SELECT DISTINCT ci.CitationID,ci.TCATSFlag,ci.TCATSLastID,ci.TCATSDisposition " & _
        "FROM tblCase c WITH (NOLOCK) " & _
        "INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON c.CaseID=cc.CaseID " & _
        "INNER JOIN tblCitation ci WITH (NOLOCK) ON c.CaseID= ci.CaseID AND cc.CitationID= ci.CitationID " & _
        "WHERE ci.TCATSDisposition IN (1,3) AND ci.TCATSHasErrors = 0 " & _
        "AND ci.SendToTCATS = 1 " & _
        "AND c.CourtTypeID=(SELECT CourtTypeID FROM tblCourtType WHERE CourtType='TR') " & _
        "ORDER BY ci.CitationID;"

#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' Same as dTCATSCitation.GetDataTable apart from the table name TCATSDisposition.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal citationID As Int64) As DataTable
        Try
            Dim dt As New DataTable("TCATSDisposition")
            Dim da As New SqlClient.SqlDataAdapter(queryText, _connectionString)
            With da.SelectCommand
                .Parameters.Add("@CitationID", SqlDbType.Int).Value = citationID
            End With
            da.Fill(dt)
            da.Dispose()
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function LoadList(Optional ByVal pbCivilTraffic As Boolean = False) As cTCATSIDs
        Try
            If pbCivilTraffic Then
                Using cmd As Database.DataCommand = NewSqlCommand(_loadTRDispositionInterfaceData)
                    Using reader As Database.DataReader = cmd.ExecuteReader()
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            Else
                Using cmd As Database.DataCommand = NewSqlCommand(_loadDispositionInterfaceData)
                    Using reader As Database.DataReader = cmd.ExecuteReader()
                        Return DataReaderToTCATSIDs(reader)
                    End Using
                End Using
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same column mapping as dTCATSCitation, because these queries return the same four
    ''' columns. Action still comes from TCATSFlag, even though these queries do not filter on it.
    ''' </summary>
    Private Function DataReaderToTCATSIDs(ByVal reader As Database.DataReader) As cTCATSIDs
        Dim ids As New cTCATSIDs()
        Try
            While reader.Read()
                Dim id As New cTCATSID()
                id.ID = reader.ReadInt64("CitationID")
                id.Action = reader.ReadInt32("TCATSFlag")
                id.LastID = reader.ReadInt64("TCATSLastID")
                id.Disposition = reader.ReadInt32("TCATSDisposition")
                ids.Add(id)
            End While

            Return ids
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class

''' <summary>
''' Reads dates from the database server's clock rather than the client's. It stores no connection
''' string of its own, since it uses only the base class's commands.
''' </summary>
Public Class dUtil
    Inherits Database.DataModuleCore

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' Style 101 keeps only the date, so the result carries midnight: a server time of 14:30 still
    ''' yields that same day at 00:00.
    ''' </summary>
    Public Function GetCurrentDate() As Date
        Try
            Using cmd As Database.DataCommand = NewSqlCommand("SELECT CONVERT(VARCHAR,GETDATE(),101) AS CurrentDate")
                ' The text is read as mm/dd/yyyy whatever the client's culture.
                Return Date.ParseExact(cmd.ExecuteScalar(), "MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The time of day in currentDate is dropped as the day is shifted back, so 23:59 on one day
    ''' gives midnight of the day before.
    ''' </summary>
    Public Function GetPreviousDate(ByVal currentDate As Date) As Date
        Try
            ' The date goes as a parameter, so no culture decides its field order. DATEADD handles
            ' month and year boundaries, so the first of a month yields the last day of the month
            ' before.
            Using cmd As Database.DataCommand = NewSqlCommand("SELECT CONVERT(VARCHAR,DATEADD(d,-1,@previousDate),101) AS CurrentDate")
                ' The SQL names this parameter @previousDate even though it carries the input
                ' date, and the name here must match the one in the SQL text.
                cmd.NewParameter.DateTimeParameter("@previousDate", currentDate)
                Return Date.ParseExact(cmd.ExecuteScalar(), "MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
