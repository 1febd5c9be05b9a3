Imports System.Reflection

' Tests run one at a time: they change the test program's settings.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Changes the test program's settings in memory, as an edited App.config would.
''' </summary>
Public Module TestSettings
    Public Sub SetAppSetting(key As String, value As String)
        Dim settings As KeyValueConfigurationCollection = RuntimeConfiguration().AppSettings.Settings
        If settings(key) IsNot Nothing Then settings.Remove(key)
        If value IsNot Nothing Then settings.Add(key, value)
    End Sub

    Public Sub SetConnectionString(name As String, value As String)
        Dim cns As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        If cns(name) IsNot Nothing Then cns.Remove(name)
        If value IsNot Nothing Then cns.Add(New ConnectionStringSettings(name, value))
    End Sub

    ''' <summary>The configuration that Mono's ConfigurationManager reads appSettings from.</summary>
    Private Function RuntimeConfiguration() As Configuration
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return CType(system.GetType().GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system), Configuration)
    End Function

    ''' <summary>Points DefCnStrKeyName at defCnName and puts the other shared settings back.</summary>
    Public Sub UseDefaults(defCnName As String)
        SetAppSetting("DefCnStrKeyName", defCnName)
        SetAppSetting("XACT_ABORT", "0")
        SetAppSetting("DBType", Nothing)
        SetAppSetting("SQLTxtFile", "~/sqllog.txt")
    End Sub

    ''' <summary>A caller's parameter list, as the tools take it.</summary>
    Public Function Params(ParamArray parameters As IDataParameter()) As DBBaseTool.ParameterCollection
        Dim result As New DBBaseTool.ParameterCollection
        result.AddRange(parameters)
        Return result
    End Function

    Public ReadOnly Property LogPath As String
        Get
            Return IO.Path.Combine(IO.Directory.GetCurrentDirectory(), "sqllog.txt")
        End Get
    End Property
End Module
