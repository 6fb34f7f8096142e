Imports DAL

''' <summary>
''' LicensingServices' invalidation and reactivation requests, sent to the licence server through
''' LicensingClient.
''' </summary>
Friend Class LicensingClient_LMS

    Private Shared Function Send(ByVal request As LicensingRequest, ByVal logger As AdvancedLogger) As LicensingResponse
        Dim client As New LicensingClient()
        client.SetStatusContext(New LicenseStatus With {.Product = request.Product})
        Return client.LMS_Query(request, logger)
    End Function

    Private Shared Function ForLicense(ByVal type As LicensingRequestType, ByVal lic As license) As LicensingRequest
        Dim request As New LicensingRequest With {.RequestType = type, .Product = lic.productID, .TicketID = lic.ticket}
        request.SetHardwareID(lic.hid)
        Return request
    End Function

    ''' <summary>
    ''' Invalidates the product's licence on this machine: the server's answer, Nothing when it refuses.
    ''' </summary>
    Public Shared Function LockInvalidate(ByVal product As String) As String
        Dim response = Send(New LicensingRequest With {.RequestType = LicensingRequestType.invalidate, .Product = product}, Nothing)
        Return If(response.Success, response.ResultMessage, Nothing)
    End Function

    ''' <summary>
    ''' Asks for the product's invalidated licence to be active again, from the named package.
    ''' </summary>
    Public Shared Function ReleaseInvalidate(ByVal packageVersion As String, ByVal product As String) As Boolean
        Return Send(New LicensingRequest With {.RequestType = LicensingRequestType.reactivateRequest, .Product = product, .OwnerComment = packageVersion}, Nothing).Success
    End Function

    Public Shared Function ReleaseInvalidateAll(ByVal packageVersion As String) As Boolean
        Return Send(New LicensingRequest With {.RequestType = LicensingRequestType.reactivateRequest, .OwnerComment = packageVersion}, Nothing).Success
    End Function

    ''' <summary>
    ''' The reactivation code that the server already holds for the licence's hardware, so that it is
    ''' not stored again; "" when it holds none.
    ''' </summary>
    Public Shared Function HidStoreRateLimited(ByVal lic As license, ByVal logger As AdvancedLogger) As String
        Dim response = Send(ForLicense(LicensingRequestType.showLicenseStatus, lic), logger)
        Return If(response.Success, If(response.ReactivationCode, ""), "")
    End Function

    ''' <summary>
    ''' Stores the licence's hardware ID with the server.
    ''' </summary>
    Public Shared Function HidStore(ByVal lic As license) As LicensingResponse
        Return Send(ForLicense(LicensingRequestType.reactivateRequest, lic), Nothing)
    End Function

    ''' <summary>
    ''' The reactivation code for the licence's hardware, "" when the server refuses.
    ''' </summary>
    Public Shared Function GetReactivationCode(ByVal lic As license) As String
        Dim response = HidStore(lic)
        Return If(response.Success, If(response.ReactivationCode, ""), "")
    End Function
End Class
