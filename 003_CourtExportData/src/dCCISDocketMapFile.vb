Imports Court.Export.Core
Imports Database_Base_Class.Database
Imports System.Data.SqlClient

''' <summary>
''' Fills a DataTable named CCISDocketMapFile from query text supplied by the caller, binding a
''' docket code ID and an application system ID.
''' </summary>
Public Class dCCISDocketMapFile
    Inherits dCCIS

    Private _connectionString As String

#Region "Constructors"
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)

        _connectionString = connectionString
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fill opens and closes the adapter's own connection, so nothing stays open. The Int64 docket
    ''' code ID is bound as a SQL int and must fit in 32 bits. Any failure is rethrown unchanged.
    ''' </summary>
    Public Function GetDataTable(ByVal queryText As String, ByVal docketCodeID As Int64, ByVal applicationSystemID As String) As DataTable
        Try
            Dim result As New DataTable("CCISDocketMapFile")
            Dim da As New SqlDataAdapter(queryText, _connectionString)
            Dim cmd As SqlCommand = da.SelectCommand
            da.SelectCommand.Parameters.Add("@DocketCodeID", SqlDbType.Int).Value = docketCodeID
            da.SelectCommand.Parameters.Add("@ApplicationSystemID", SqlDbType.VarChar).Value = applicationSystemID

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
