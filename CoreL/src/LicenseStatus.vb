Imports DAL

''' <summary>
''' The product being licensed and the settings its requests go out with.
''' </summary>
Public Class LicenseStatus
    Public Product As String
    Public sysavia As New SysaviaSettings
End Class

Public Class SysaviaSettings
    Public Proxy As New ProxySettings
End Class

''' <summary>
''' The proxy that requests to the licence server go through; none when Address is empty.
''' </summary>
Public Class ProxySettings
    Public Address As String = ""
    Public User As String = ""
    Public Password As String = ""

    Public ReadOnly Property HasProxy As Boolean
        Get
            Return Not String.IsNullOrEmpty(Address)
        End Get
    End Property
End Class

Public Module Products
    ''' <summary>
    ''' The product's name as the licence server knows it (SysaviaProducts), whatever its case;
    ''' another name is kept as it is.
    ''' </summary>
    Public Function ProductMapping(ByVal product As String) As String
        Dim known As String = SysaviaProducts.All.FirstOrDefault(Function(p) String.Equals(p, product, StringComparison.OrdinalIgnoreCase))
        Return If(known, product)
    End Function
End Module
