Namespace My
    Partial Friend NotInheritable Class MySettings
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost/RevQService/RevQService.asmx")>
        Public ReadOnly Property PELLANIA_RevQService_RevQ_x0020_Web_x0020_Service() As String
            Get
                Return CType(Me("PELLANIA_RevQService_RevQ_x0020_Web_x0020_Service"), String)
            End Get
        End Property
    End Class
End Namespace
