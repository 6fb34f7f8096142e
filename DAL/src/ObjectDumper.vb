Imports System.Reflection

Public Class ObjectDumper
    ''' <summary>
    ''' Lists the public fields and properties of obj as "Type: name=value ...". A member that is an
    ''' object is dumped the same way while depth is above 0, and shown as {...} once it is not.
    ''' </summary>
    Public Shared Function Dump(ByVal obj As Object, ByVal depth As Integer) As String
        If obj Is Nothing Then Return "Nothing"
        If TypeOf obj Is String OrElse obj.GetType().IsValueType Then Return obj.ToString()

        Dim parts As New List(Of String)
        For Each m As MemberInfo In obj.GetType().GetMembers(BindingFlags.Public Or BindingFlags.Instance)
            Dim value As Object
            If TypeOf m Is FieldInfo Then
                value = CType(m, FieldInfo).GetValue(obj)
            ElseIf TypeOf m Is PropertyInfo AndAlso CType(m, PropertyInfo).GetIndexParameters().Length = 0 Then
                value = CType(m, PropertyInfo).GetValue(obj, Nothing)
            Else
                Continue For
            End If

            If value Is Nothing OrElse TypeOf value Is String OrElse value.GetType().IsValueType Then
                parts.Add(m.Name & "=" & Dump(value, depth))
            ElseIf depth > 0 Then
                parts.Add(m.Name & "={ " & Dump(value, depth - 1) & " }")
            Else
                parts.Add(m.Name & "={...}")
            End If
        Next
        Return obj.GetType().Name & ": " & String.Join(" ", parts)
    End Function
End Class
