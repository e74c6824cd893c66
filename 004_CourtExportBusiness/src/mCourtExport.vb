Imports System.Xml
Module mCourtExport


    ''******************************************************************************
    ''	CheckIfContentExists
    ''		Checks whether any of the named elements occur in the XML
    ''
    ''******************************************************************************
    Public Function CheckIfContentExists(ByVal psColumnNames As String, ByVal psNewXml As String) As Boolean

        Dim lsColumn As String
        Dim loXmlDocument As New XmlDocument
        ' Names are separated by "|", so "A|B" returns True if either A or B occurs.
        Dim laColumns As String() = psColumnNames.Split("|"c)

        ' The fragment is wrapped in a root element so that several top-level elements still load
        ' as one document. Malformed XML throws.
        Try

            'Do not resolve external entities
            loXmlDocument.XmlResolver = Nothing

            'Load the new Xml into the xml document object
            loXmlDocument.LoadXml("<root>" & psNewXml & "</root>")

            'Now, check to see if any of the elements exist
            For Each lsColumn In laColumns
                ' Names match exactly and case-sensitively at any depth. The first match returns
                ' True without checking the rest.
                If loXmlDocument.GetElementsByTagName(lsColumn).Count > 0 Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            Throw

        End Try

    End Function

End Module
