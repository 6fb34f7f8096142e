''' <summary>
''' Holds the fields of one licensing call and round-trips them through XmlSerialize and XmlParse;
''' ToString returns the same XML. SetHardwareID stores the hardware ID and takes SysaviaRsaCapable
''' from SysInfo.Is64Bit, so a caller that only assigns HardwareID leaves that flag False.
''' </summary>
Public Class LicensingRequest
    Public RequestType As LicensingRequestType

    Public SysaviaRsaCapable As Boolean

    Public ContractID As String
    Public Product As String
    Public HardwareID As String
    Public CUCM_IP As String

    Public OwnerFirstName As String
    Public OwnerLastName As String
    Public OwnerEmail As String
    Public OwnerComment As String

    Public TicketID As String
    Public InvalidationCode As String

    Public IsAutoApproval As Boolean
    Public ApproverEmail As String
    Public ApproverPassword As String

    Public Sub SetHardwareID(ByVal hid As String)
        HardwareID = hid
        SysaviaRsaCapable = SysInfo.Is64Bit
    End Sub

    Public Function ToXml() As String
        Return XmlSerialize(Me)
    End Function

    Public Shared Function FromXml(ByVal xml As String) As LicensingRequest
        Return XmlParse(Of LicensingRequest)(xml)
    End Function

    Public Overrides Function ToString() As String
        Return ToXml()
    End Function

End Class
