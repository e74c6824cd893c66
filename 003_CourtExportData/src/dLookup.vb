Imports Database_Base_Class
Imports Court.Export.Core

''' <summary>
''' Reads code and description pairs for one lookup group.
''' </summary>
Public Class dLookup
    Inherits Database.DataModuleCore

#Region " SQLs "
    Private Const _getLookupByLookupGroup As String = "SELECT Code,Description FROM tblLookup WHERE LookupGroup=@LookupGroup ORDER BY Description"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' Entries come sorted by Description, not by Code. An unknown group gives an empty list.
    ''' </summary>
    Public Function GetLookups(ByVal lookupGroup As String) As cLookups
        Try
            ' Both Using blocks dispose the reader and command even though Return leaves from
            ' inside them, so they are released on success and on error alike.
            Using cmd As Database.DataCommand = NewSqlCommand(_getLookupByLookupGroup)
                cmd.NewParameter.StringParameter("@lookupGroup", lookupGroup)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToLookups(reader)
                End Using
            End Using
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its stack trace intact, so
            ' the caller sees the original database error.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A fresh cLookup is made per row so each added entry is a separate object; the loop ends when
    ''' Read returns False, and the caller's Using closes the reader afterwards.
    ''' </summary>
    Private Function DataReaderToLookups(ByVal reader As Database.DataReader) As cLookups
        Dim Lookups As New cLookups
        Try
            While reader.Read
                Dim Lookup As New cLookup

                Lookup.Code = reader.ReadString("Code")
                Lookup.Description = reader.ReadString("Description")

                Lookups.Add(Lookup)
            End While
            Return Lookups
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
