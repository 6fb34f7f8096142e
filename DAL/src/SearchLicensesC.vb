''' <summary>
''' The filter of license.GetList.
''' </summary>
Public Class SearchLicensesC
    Public enabled As Boolean = False

    Public Overrides Function ToString() As String
        Return String.Format("enabled={0}", Me.enabled.ToString)
    End Function
End Class
