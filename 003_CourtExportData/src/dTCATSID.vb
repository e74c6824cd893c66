' Looks up citation IDs starting from different records: a citation itself, a case charge, a
' party, a case party or a case compliance row. Each public method binds one ID, runs its join and
' hands the reader to DataReaderToTCATSIDs, which returns a cTCATSIDs with only ID filled. No
' matches give an empty collection, and a join can give several entries when more than one
' citation fits.
Imports Database_Base_Class
Imports Court.Export.Core

Public Class dTCATSID
    Inherits Database.DataModuleCore

#Region " SQLs "
    ''' <summary>
    ''' Returns the citation ID only when such a citation row exists, so the result shows whether it
    ''' exists.
    ''' </summary>
    Private Const _getCitationID As String = "SELECT CitationID FROM tblCitation WITH (NOLOCK) WHERE CitationID=@citationID"
    ''' <summary>
    ''' Unlike the other lookups, this join has no NOLOCK hints, so it reads under the session's
    ''' normal locking.
    ''' </summary>
    Private Const _getCitationIDByCaseCharge As String = "SELECT ci.CitationID FROM tblCitation ci INNER JOIN tblCaseCharge cc ON ci.CitationID = cc.CitationID WHERE cc.CaseChargeID = @caseChargeID"
    ''' <summary>
    ''' Follows the party through each case where it is the defendant ('DEF') to that case's
    ''' citations, so a party on several cases gets several IDs.
    ''' </summary>
    Private Const _getCitationIDByParty As String = "SELECT ci.CitationID FROM tblCitation ci WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON ci.CaseID = c.CaseID INNER JOIN tblCaseParty cp WITH (NOLOCK) ON c.CaseID = cp.CaseID AND cp.CasePartyType = 'DEF' INNER JOIN tblParty p WITH (NOLOCK) ON cp.PartyID=p.PartyID WHERE p.PartyID=@partyID"
    ''' <summary>
    ''' Works like the party lookup but starts from one case-party row, which must itself be of type
    ''' DEF for any citation to return.
    ''' </summary>
    Private Const _getCitationIDByCaseParty As String = "SELECT ci.CitationID FROM tblCitation ci WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON ci.CaseID = c.CaseID INNER JOIN tblCaseParty cp WITH (NOLOCK) ON c.CaseID = cp.CaseID AND cp.CasePartyType = 'DEF' WHERE cp.CasePartyID=@casePartyID"
    ''' <summary>
    ''' Goes from the compliance row to its case charge, and from there to the charge's citation.
    ''' </summary>
    Private Const _getCitationIDByCaseCompliance As String = "SELECT ci.CitationID FROM tblCitation ci WITH (NOLOCK) INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON ci.CitationID = cc.CitationID INNER JOIN tblCaseCompliance cm WITH (NOLOCK) ON cc.CaseChargeID = cm.CaseChargeID WHERE cm.CaseComplianceID=@caseComplianceID"
    Private Const _getCitationIDByD6Action As String = "SELECT ci.CitationID FROM tblCitation ci WITH (NOLOCK) INNER JOIN tblCaseCharge cc WITH (NOLOCK) ON ci.CitationID = cc.CitationID INNER JOIN tblCaseCompliance cm WITH (NOLOCK) ON cc.CaseChargeID = cm.CaseChargeID WHERE cm.CaseComplianceID=@caseComplianceID"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function GetCitationIDs(ByVal citationID As Int64) As cTCATSIDs
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getCitationID)
                cmd.NewParameter.Int64Parameter("@citationID", citationID)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToTCATSIDs(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetCitationIDsByCaseCharge(ByVal caseChargeID As Int64) As cTCATSIDs
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getCitationIDByCaseCharge)
                cmd.NewParameter.Int64Parameter("@caseChargeID", caseChargeID)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToTCATSIDs(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetCitationIDsByParty(ByVal partyID As Int64) As cTCATSIDs
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getCitationIDByParty)
                cmd.NewParameter.Int64Parameter("@partyID", partyID)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToTCATSIDs(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetCitationIDsByCaseParty(ByVal casePartyID As Int64) As cTCATSIDs
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getCitationIDByCaseParty)
                cmd.NewParameter.Int64Parameter("@casePartyID", casePartyID)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToTCATSIDs(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetCitationIDsByCaseCompliance(ByVal caseComplianceID As Int64) As cTCATSIDs
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getCitationIDByCaseCompliance)
                cmd.NewParameter.Int64Parameter("@caseComplianceID", caseComplianceID)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToTCATSIDs(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function DataReaderToTCATSIDs(ByVal reader As Database.DataReader) As cTCATSIDs
        Dim tcatsIDs As New cTCATSIDs
        Try
            While reader.Read
                Dim tcatsID As New cTCATSID
                ' Only the ID is set, and the other cTCATSID members keep whatever a new instance
                ' starts with.
                tcatsID.ID = reader.ReadInt64("CitationID")

                tcatsIDs.Add(tcatsID)
            End While
            Return tcatsIDs
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
