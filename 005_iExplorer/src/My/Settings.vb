Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module

    Partial Friend NotInheritable Class MySettings
        ''' <summary>
        ''' The update file that Check For Updates and the check on start read; iExplorer.exe.config sets it
        ''' (here a local listener on 127.0.0.1).
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.vendor.example/iphoneexplorer/upgrade.php")> _
        Public ReadOnly Property updateCheckURL() As String
            Get
                Return CType(Me("updateCheckURL"), String)
            End Get
        End Property
        ''' <summary>
        ''' Where the crash dialog's Send posts the report; iExplorer.exe.config sets it (a local receiver).
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.crashreports.example/crashreportform.php")> _
        Public ReadOnly Property crashReportURL() As String
            Get
                Return CType(Me("crashReportURL"), String)
            End Get
        End Property
    End Class
End Namespace
