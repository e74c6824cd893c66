Imports System.Configuration
Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' One stand-in database for the tests that call the project's classes in this process. The classes
''' read ConfigurationManager.AppSettings("ConnectionString") and ("SettingsGroup"); APP_CONFIG_FILE,
''' set before the first read, makes ConfigurationManager load a config file written here instead of
''' the test host's own.
''' </summary>
Public Class SharedDatabase
    Inherits TestDatabase

    Public Sub New()
        Dim configFile = Path.Combine(Folder, "tests.config")
        Dim settings As New XElement("appSettings")
        For Each setting In {({"ConnectionString", ConnectionString}), ({"SettingsGroup", "CourtExport"}), ({"AutoDocketTCATS", "0"}), ({"CommandTimeout", "300"})}
            settings.Add(New XElement("add", New XAttribute("key", setting(0)), New XAttribute("value", setting(1))))
        Next
        Dim config As New XDocument(New XElement("configuration", settings))
        config.Save(configFile)
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", configFile)
        If ConfigurationManager.AppSettings("ConnectionString") <> ConnectionString Then
            Throw New InvalidOperationException("ConfigurationManager was read before APP_CONFIG_FILE was set.")
        End If
    End Sub
End Class

''' <summary>Its tests run one after another on the shared database.</summary>
<CollectionDefinition("InProcess")>
Public Class InProcessCollection
    Implements ICollectionFixture(Of SharedDatabase)
End Class
