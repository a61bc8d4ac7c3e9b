''' <summary>
''' Reads a setting of the web application (appSettings in web.config); "" when it is not set.
''' </summary>
Module WebConfig
    Public Function GetParameter(ByVal name As String) As String
        Return System.Configuration.ConfigurationManager.AppSettings(name) & ""
    End Function
End Module
