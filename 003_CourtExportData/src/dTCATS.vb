Imports Court.Export.Core
Imports Database_Base_Class.Database

''' <summary>
''' Stores generated export records in tblTCATS, returns each new key, and reads a single record
''' back by that key.
''' </summary>
Public Class dTCATS
    Inherits DataModuleCore
    ''' <summary>
    ''' The batch inserts and then selects SCOPE_IDENTITY() in the same command. The value returned
    ''' is therefore the identity made by this insert, not one created by a trigger or another
    ''' session.
    ''' </summary>
    Private Const _addTCATS As String = "INSERT INTO tblTCATS (FileName,FileType,FileVersion,SourceTableID,ExportRecord) VALUES (@fileName,@fileType,@fileVersion,@sourceTableID,@exportRecord);SELECT CAST(SCOPE_IDENTITY() AS int);"
    Private Const _getTCATS As String = "SELECT TCATSID,FileName,FileType,FileVersion,SourceTableID,ExportRecord,CreateDate FROM tblTCATS WHERE TCATSID = @tcatsID;"

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The new TCATSID comes back through ExecuteScalarInt64 from the trailing SELECT. If the
    ''' insert throws, the exception propagates and no ID is returned.
    ''' </summary>
    Public Function AddTCATS(ByVal fileName As String, ByVal fileType As String, ByVal fileVersion As String, ByVal sourceTableID As Int64, ByVal exportRecord As String) As Int64
        Dim result As Int64

        Try
            Using cmd As DataCommand = NewSqlCommand(_addTCATS)
                cmd.NewParameter.StringParameter("@fileName", fileName)
                cmd.NewParameter.StringParameter("@fileType", fileType)
                cmd.NewParameter.StringParameter("@fileVersion", fileVersion)
                cmd.NewParameter.Int64Parameter("@sourceTableID", sourceTableID)
                cmd.NewParameter.StringParameter("@exportRecord", exportRecord)
                result = cmd.ExecuteScalarInt64
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The reader has its own Using inside the command's, so it is closed before the command is
    ''' disposed.
    ''' </summary>
    Public Function GetTCATS(ByVal tcatsID As Int64) As cTCATS
        Dim result As cTCATS

        Try
            Using cmd As DataCommand = NewSqlCommand(_getTCATS)
                cmd.NewParameter.Int64Parameter("@tcatsID", tcatsID)
                Using reader As DataReader = cmd.ExecuteReader()
                    result = DataReaderToTCATS(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return result
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Copies every column of each row into the same cTCATS, so when several rows come back the
    ''' last one wins. When no row matches, the new cTCATS is returned with none of these fields
    ''' assigned.
    ''' </summary>
    Private Function DataReaderToTCATS(ByVal reader As DataReader) As cTCATS
        Try
            Dim result As New cTCATS
            While reader.Read()
                result.TCATSID = reader.ReadInt64("TCATSID")
                result.FileName = reader.ReadString("FileName")
                result.FileType = reader.ReadString("FileType")
                result.FileVersion = reader.ReadString("FileVersion")
                result.SourceTableID = reader.ReadInt64("SourceTableID")
                result.ExportRecord = reader.ReadString("ExportRecord")
                result.CreateDate = reader.ReadDateTime("CreateDate")
            End While
            Return result
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
End Class
