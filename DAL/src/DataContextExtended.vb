Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' The base of the DAL's data contexts.
''' </summary>
Public Class DataContextExtended
    Inherits DataContext

    Public Sub New(ByVal connection As String, ByVal mapping As MappingSource)
        MyBase.New(connection, mapping)
    End Sub

    Public Sub New(ByVal connection As IDbConnection, ByVal mapping As MappingSource)
        MyBase.New(connection, mapping)
    End Sub
End Class
