''' <summary>
''' Product names kept as shared strings, with All gathering the six of them. All copies the values
''' when the type is initialized, so reassigning a field later leaves All unchanged.
''' </summary>
Public Class SysaviaProducts
    Public Shared ReportTool As String = "Report Tool"
    Public Shared PhoneControlTool_Desktop As String = "Phone Control Tool"
    Public Shared ProvisioningSystem As String = "Provisioning System"
    Public Shared EnterpriseDirectory As String = "Enterprise Directory"

    Public Shared PhoneControlTool_Web As String = "Phone Control Tool (Web)"
    Public Shared PagingAnnouncer As String = "Paging Announcer"

    Public Shared All() As String = {ReportTool, PhoneControlTool_Desktop, ProvisioningSystem, EnterpriseDirectory, PhoneControlTool_Web, PagingAnnouncer}


End Class
