' Supplies editor helpers: a default value for each ArcGIS field type, and a Boolean setting read
' from and written to the ArcGIS.Desktop.Editing.Settings section under the userSettings group of
' the user-level application configuration. ReadSettings and WriteSettings each open the
' configuration on their own and share no state. A setting's value is stored as the inner text of
' a "value" XML element, which WriteSettings writes and ReadSettings parses back as a Boolean.
Imports System.Configuration
Imports System.IO
Imports System.Xml
Module ArcGISProEditorModule

    ''' <summary>
    ''' Return the default value for a field type.
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    Public Function GetFieldTypeDefaultValue(type As ArcGIS.Core.Data.FieldType) As Object
        ' String, Blob and XML fields map to an empty string, and every other field type falls
        ' back to the integer 0.
        Select Case type
            Case ArcGIS.Core.Data.FieldType.String
                Return ""
            Case ArcGIS.Core.Data.FieldType.Blob
                Return ""
            Case ArcGIS.Core.Data.FieldType.XML
                Return ""
            Case Else
                Return 0
        End Select
    End Function


    Public Function ReadSettings(name As String) As Boolean
        ' Open the ArcGIS editor settings from the user's local app data path
        Const userRoamingConfigFile As ConfigurationUserLevel = ConfigurationUserLevel.PerUserRoamingAndLocal
        ' PerUserRoamingAndLocal opens the user-level configuration, which merges the roaming and
        ' local levels, where user settings are persisted.
        Dim settings As Configuration = ConfigurationManager.OpenExeConfiguration(userRoamingConfigFile)

        ' Access up the XML document containing tool settings
        Const userSettingsGroup As String = "userSettings"
        Dim settingsSection As ConfigurationSectionGroup = settings.SectionGroups.Item(userSettingsGroup)

        ' Access the ArcGIS.Desktop.Editing.Settings section
        Dim editorSetting As ClientSettingsSection = settingsSection?.Sections("ArcGIS.Desktop.Editing.Settings")

        ' Get a particular setting and convert the underlying value to required data type
        Dim value As String = If(editorSetting?.Settings.Get(name)?.Value?.ValueXml?.InnerText, "False")
        ' Text other than "True" or "False" (case-insensitive) makes Boolean.Parse throw
        ' FormatException.
        Return Boolean.Parse(value)
    End Function

    Public Function WriteSettings(name As String, value As Boolean)
        Const userRoamingConfigFile As ConfigurationUserLevel = ConfigurationUserLevel.PerUserRoamingAndLocal
        Dim settings As Configuration = ConfigurationManager.OpenExeConfiguration(userRoamingConfigFile)
        Const userSettingsGroup As String = "userSettings"
        Dim settingsSection As ConfigurationSectionGroup = settings.SectionGroups(userSettingsGroup)
        Dim editorSettings As ClientSettingsSection = settingsSection?.Sections("ArcGIS.Desktop.Editing.Settings")
        Dim editorSetting As SettingElement = editorSettings?.Settings.Get(name)

        If editorSetting Is Nothing Then
            ' A missing setting is created with String serialization, and its value node is built
            ' as a "value" XElement and read into an XmlDocument node, because ValueXml takes an
            ' XmlNode.
            editorSetting = New SettingElement(name, SettingsSerializeAs.String)

            Dim xEsri = New XElement(XName.Get("value"))
            Dim xd = New XmlDocument
            Dim xValue = CType(xd.ReadNode(xEsri.CreateReader), XmlElement)

            ' Boolean.ToString writes "True" or "False", which ReadSettings can parse.
            xValue.InnerText = value.ToString()
            editorSetting.Value.ValueXml = xValue
            editorSettings?.Settings.Add(editorSetting)
        Else
            Dim xd = New XmlDocument
            ' The existing element is copied by passing its OuterXml through a new XmlDocument,
            ' which keeps its name and attributes, and only its text is replaced.
            Dim sr As TextReader = New StringReader(editorSetting.Value.ValueXml.OuterXml)
            Dim xValue = CType(xd.ReadNode(XmlReader.Create(sr)), XmlElement)
            xValue.InnerText = value.ToString()
            editorSetting.Value.ValueXml = xValue
        End If

        ' Save writes the changed configuration to the user's file; without it the change stays in
        ' memory only.
        settings.Save()
    End Function

End Module
