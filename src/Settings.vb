Imports System.Configuration

''' <summary>
''' Values read from the applicationSettings section for Terminal.Settings in the program's
''' .exe.config file.
''' </summary>
Public Class Settings
    Inherits ApplicationSettingsBase

    ''' <summary>
    ''' When True, each packet also shows its printable bytes.
    ''' </summary>
    <ApplicationScopedSetting(), DefaultSettingValue("True")>
    Public ReadOnly Property DisplayAscii() As Boolean
        Get
            Return CBool(Me("DisplayAscii"))
        End Get
    End Property
End Class
