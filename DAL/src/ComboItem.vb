''' <summary>
''' Pairs a bound value with the text shown for it; ToString returns that text, so anything
''' rendering the item as a string shows it. The one-argument constructor takes the text from the
''' value's ToString, which throws for Nothing. HasBindingObject is False only for Nothing, and for
''' a value-type T it is always True.
''' </summary>
Public Class ComboItem(Of T)
    Dim _bindingObject As T = Nothing
    Dim _displayValue As String = ""

    Public ReadOnly Property HasBindingObject() As Boolean
        Get
            Return (_bindingObject IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property BindingObject() As T
        Get
            Return _bindingObject
        End Get
    End Property

    Public ReadOnly Property Display() As String
        Get
            Return _displayValue
        End Get
    End Property

    Public Sub New(ByVal aBindingValue As T, ByVal aDisplayValue As String)
        _bindingObject = aBindingValue
        _displayValue = aDisplayValue
    End Sub

    Public Sub New(ByVal aBindingValue As T)
        _bindingObject = aBindingValue
        _displayValue = aBindingValue.ToString()
    End Sub

    Public Overrides Function ToString() As String
        Return _displayValue
    End Function
End Class
