''' <summary>
''' Wraps the underlying cause of a hardware ID read failure and exposes the same
''' StyleLib.CommonMessage through both Message and UserFriendlyMessage.
''' </summary>
Public Class HIDReadFailureException
    Inherits Exception

    Public Sub New(ByVal innerException As Exception)

        MyBase.New(StyleLib.CommonMessage, innerException)

    End Sub

    Public ReadOnly Property UserFriendlyMessage As String
        Get
            Return StyleLib.CommonMessage
        End Get
    End Property

End Class
