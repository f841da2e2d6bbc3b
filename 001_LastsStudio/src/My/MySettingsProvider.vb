Imports System.Configuration

Namespace My

    <SettingsProvider(GetType(MySettingsProvider))>
    Partial Friend NotInheritable Class MySettings
    End Class

    ''' <summary>
    ''' Reads the settings as .NET Framework does: application values and user defaults from the
    ''' program's .config, the user's own values from AppData. Mono's provider ignores the user
    ''' defaults of the .config and saves wrong values, so the plug-in brings its own.
    ''' </summary>
    Friend NotInheritable Class MySettingsProvider
        Inherits SettingsProvider

        ''' <summary>
        ''' The ApplicationName defaults to the product name. UserFile builds its folder name from
        ''' the same constant, with the spaces removed.
        ''' </summary>
        Public Overrides Property ApplicationName As String = ls.Core.md_Plugin.cProductName

        Public Overrides Sub Initialize(name As String, config As Specialized.NameValueCollection)
            ' The given name is ignored, and the base always gets this class's name. The base
            ' provider initialisation throws on a null or empty name, so this avoids that.
            MyBase.Initialize(NameOf(MySettingsProvider), config)
        End Sub

        Private Shared Function UserFile() As String
            ' The user's values live in AppData, in a folder named after the product with its
            ' spaces removed, in a file named user.config.
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ls.Core.md_Plugin.cProductName.Replace(" ", ""), "user.config")
        End Function

        Private Shared Function IsUserScoped(ivProperty As SettingsProperty) As Boolean
            ' Only the UserScopedSettingAttribute makes a property user-scoped. Every other
            ' property is looked up under applicationSettings and never read from or written to
            ' the user file.
            Return ivProperty.Attributes.ContainsKey(GetType(UserScopedSettingAttribute))
        End Function

        Public Overrides Function GetPropertyValues(context As SettingsContext, collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
            Dim vValues As New SettingsPropertyValueCollection
            ' When there is no user file, an empty root stands in for it, so every property keeps
            ' its .config value or its default.
            Dim vUser As XElement = If(IO.File.Exists(UserFile), XElement.Load(UserFile), New XElement("settings"))
            For Each vProperty As SettingsProperty In collection
                Dim vValue As New SettingsPropertyValue(vProperty)
                ' The section path is "userSettings/" or "applicationSettings/" followed by the
                ' group name from the context. TryCast yields Nothing when that section is
                ' missing. The ?. then leaves vElement Nothing, so the property keeps its default
                ' value.
                Dim vSection = TryCast(ConfigurationManager.GetSection($"{If(IsUserScoped(vProperty), "userSettings", "applicationSettings")}/{context("GroupName")}"), ClientSettingsSection)
                Dim vElement = vSection?.Settings.Get(vProperty.Name)
                If vElement IsNot Nothing Then vValue.SerializedValue = vElement.Value.ValueXml.InnerText
                ' This must come after the .config read: a user's saved value from AppData
                ' overrides the .config user default.
                If IsUserScoped(vProperty) AndAlso vUser.Element(vProperty.Name) IsNot Nothing Then vValue.SerializedValue = vUser.Element(vProperty.Name).Value
                vValue.IsDirty = False
                vValues.Add(vValue)
            Next
            Return vValues
        End Function

        Public Overrides Sub SetPropertyValues(context As SettingsContext, collection As SettingsPropertyValueCollection)
            ' The file is rebuilt from scratch on each save. It keeps only the user-scoped values
            ' in this collection, one element per property name, with the serialized value as its
            ' text.
            Dim vUser As New XElement("settings")
            For Each vValue As SettingsPropertyValue In collection
                If IsUserScoped(vValue.Property) Then vUser.Add(New XElement(vValue.Name, vValue.SerializedValue))
            Next
            ' CreateDirectory creates any missing folders and does nothing when they already
            ' exist, so the first save works.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(UserFile))
            vUser.Save(UserFile)
        End Sub

    End Class

End Namespace
