Imports System.Configuration

'The service's settings, read from the appSettings section of web.config
Namespace My
    Friend NotInheritable Class MySettings
        ''' <summary>
        ''' A single shared instance serves every caller; it holds no values of its own, so each
        ''' property read goes to the configuration again.
        ''' </summary>
        Public Shared ReadOnly Property [Default]() As New MySettings

        Public ReadOnly Property BQOWSWebService_BQOHost2011WebServices_BQOHost2011WebServices() As String
            Get
                ' AppSettings gives Nothing when web.config has no entry with this exact key, so
                ' callers must allow for a missing value.
                Return ConfigurationManager.AppSettings("BQOWSWebService_BQOHost2011WebServices_BQOHost2011WebServices")
            End Get
        End Property

        Public ReadOnly Property HostAdminUserName() As String
            Get
                Return ConfigurationManager.AppSettings("HostAdminUserName")
            End Get
        End Property

        Public ReadOnly Property HostAdminPassword() As String
            Get
                Return ConfigurationManager.AppSettings("HostAdminPassword")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming the module; the property hands
    ''' back the one shared instance.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
