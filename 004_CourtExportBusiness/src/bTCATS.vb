' Stores and fetches TCATS export records through a dTCATS opened per call on the ConnectionString
' app setting and disposed on return.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public NotInheritable Class bTCATS

#Region " Data Access Methods "

    ''' <summary>
    ''' File name, type, version, source table id and the export record text go to dTCATS unchanged,
    ''' and the Long it returns is passed back as is.
    ''' </summary>
    Public Shared Function AddTCATS(ByVal fileName As String, ByVal fileType As String, ByVal fileVersion As String, ByVal sourceTableID As Long, ByVal exportRecord As String) As Long

        Try
            Using data As New dTCATS(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.AddTCATS(fileName, fileType, fileVersion, sourceTableID, exportRecord)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Shared Function GetTCATS(ByVal tcatsID As Long) As cTCATS

        Try
            Using data As New dTCATS(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetTCATS(tcatsID)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
