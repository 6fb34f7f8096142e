''' <summary>
''' Names of four license tiers, kept in shared fields that callers can reassign.
''' </summary>
Public Class SysaviaLicenses
    Public Shared Basic As String = "Basic"
    Public Shared Standard As String = "Standard"
    Public Shared Professional As String = "Professional"
    Public Shared Enterprise As String = "Enterprise"

End Class
