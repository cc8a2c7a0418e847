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
        ''' The update file that Check For Updates and the check on start read (set in iExplorer.exe.config).
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.vendor.example/iphoneexplorer/upgrade.php")> _
        Public ReadOnly Property updateCheckURL() As String
            Get
                Return CType(Me("updateCheckURL"), String)
            End Get
        End Property
    End Class
End Namespace
