''' <summary>
''' The TRU Link endpoint and the site's credentials that the requests and their token carry.
''' </summary>
Public Class clsTrustTRULinkPluginSettings
    Inherits clsPluginSettings(Of clsTrustTRULinkPluginSettings)

    Public Property SiteID As String = ""
    Public Property TerminalSerialNumber As String = ""
    Public Property SitePassword As String = ""
    Public Property Endpoint As String = ""
End Class
