''' <summary>
''' Contracts are equal when their ids match, and the hash uses the id too, so hashing collections
''' and Distinct treat same-id rows as one.
''' </summary>
Public Class ContractComparer
    Implements IEqualityComparer(Of contract)

    Public Overloads Function Equals(ByVal x As contract, ByVal y As contract) As Boolean Implements IEqualityComparer(Of contract).Equals
        Return x.id = y.id
    End Function

    Public Overloads Function GetHashCode(ByVal obj As contract) As Integer Implements IEqualityComparer(Of contract).GetHashCode
        Return obj.id.GetHashCode
    End Function

End Class
