Imports System.Configuration
Imports System.Reflection

<Assembly: AppConfigSettings>

''' <summary>
''' Mono's settings provider reads the .config of the entry assembly, and xunit runs the tests in an
''' AppDomain that has none, so the My.Settings sections of App.config would be left at their
''' defaults (the public addresses). Apply copies every setting of the applicationSettings and
''' userSettings sections into the settings class the section is named after, once, before the
''' first test; a fixture that uses the settings calls it first.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public Class AppConfigSettingsAttribute
    Inherits Sdk.BeforeAfterTestAttribute

    Private Shared _Applied As Boolean

    Public Overrides Sub Before(methodUnderTest As MethodInfo)
        Apply()
    End Sub

    Public Shared Sub Apply()
        SyncLock GetType(AppConfigSettingsAttribute)
            If _Applied Then Return
            _Applied = True
            ' The settings classes live in the referenced assemblies or in theirs.
            Dim vAssemblies = Assembly.GetExecutingAssembly.GetReferencedAssemblies.Select(Function(n) Assembly.Load(n)).ToList
            For Each vReference In vAssemblies.SelectMany(Function(a) a.GetReferencedAssemblies).ToList
                Try
                    vAssemblies.Add(Assembly.Load(vReference))
                Catch
                End Try
            Next
            Dim vConfig = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            For Each vSection In vConfig.Root.Elements.Where(Function(e) e.Name = "applicationSettings" OrElse e.Name = "userSettings").Elements
                Dim vType = vAssemblies.Select(Function(a) a.GetType(vSection.Name.LocalName)).First(Function(t) t IsNot Nothing)
                Dim vSettings = CType(vType.GetProperty("Default", BindingFlags.Public Or BindingFlags.Static).GetValue(Nothing), ApplicationSettingsBase)
                For Each vSetting In vSection.Elements("setting")
                    Dim vName = vSetting.Attribute("name").Value
                    vSettings(vName) = Convert.ChangeType(vSetting.Element("value").Value, vSettings.Properties(vName).PropertyType, Globalization.CultureInfo.InvariantCulture)
                Next
            Next
        End SyncLock
    End Sub

End Class
