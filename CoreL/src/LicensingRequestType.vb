''' <summary>
''' What a LicensingRequest asks the licence server for.
''' </summary>
Public Enum LicensingRequestType
    newOrder
    newOrderApprovedByCucmPro
    invalidate
    invalidateResend
    reactivateRequest
    showContractDetails
    showLicenseStatus
    feedback
End Enum
