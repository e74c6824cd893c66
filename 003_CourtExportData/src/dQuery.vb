' Reads stored SQL definitions from tblQuery. GetQuery returns the full rows matching a type and
' key as cQuerys, with QueryText holding SQL that other code can run. GetQueryKeys returns only
' the keys of Export queries whose key matches a LIKE pattern.
Imports Database_Base_Class
Imports Court.Export.Core

Public Class dQuery
    Inherits Database.DataModuleCore

#Region " SQLs "
    Private Const _getQueryByQueryKey As String = "SELECT QueryID,QueryKey,Description,LongDescription,QueryType,QueryText FROM tblQuery WHERE QueryType=@queryType AND QueryKey=@queryKey"
    ''' <summary>
    ''' The query type is fixed to 'Export' in this text, so only the key pattern filters: a pattern
    ''' such as 'TCATS%' returns every Export key that starts with TCATS.
    ''' </summary>
    Private Const _getExportReports As String = "SELECT QueryKey FROM tblQuery WHERE QueryType='Export' AND QueryKey LIKE @queryKey;"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function GetQuery(ByVal queryType As String, ByVal queryKey As String) As cQuerys
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getQueryByQueryKey)
                cmd.NewParameter.StringParameter("@queryType", queryType)
                cmd.NewParameter.StringParameter("@queryKey", queryKey)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    ' An unknown type or key yields an empty cQuerys rather than an error.
                    Return DataReaderToQuerys(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetQueryKeys(ByVal queryType As String, ByVal queryKey As String) As cQueryKeys
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getExportReports)
                cmd.NewParameter.StringParameter("@queryType", queryType)
                cmd.NewParameter.StringParameter("@queryKey", queryKey)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToQueryKeys(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one cQuery per row in reader order. The reader must be open and not yet advanced past
    ''' its first row.
    ''' </summary>
    Private Function DataReaderToQuerys(ByVal reader As Database.DataReader) As cQuerys
        Dim Querys As New cQuerys
        Try
            While reader.Read
                Dim query As New cQuery

                query.QueryID = reader.ReadInt32("QueryID")
                query.QueryKey = reader.ReadString("QueryKey")
                query.Description = reader.ReadString("Description")
                query.LongDescription = reader.ReadString("LongDescription")
                query.QueryType = reader.ReadString("QueryType")
                query.QueryText = reader.ReadString("QueryText")

                Querys.Add(query)
            End While
            Return Querys
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only the QueryKey column is read, and each key is added as a plain string.
    ''' </summary>
    Private Function DataReaderToQueryKeys(ByVal reader As Database.DataReader) As cQueryKeys
        Dim queryKeys As New cQueryKeys
        Try
            While reader.Read
                queryKeys.Add(reader.ReadString("QueryKey"))
            End While
            Return queryKeys
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
