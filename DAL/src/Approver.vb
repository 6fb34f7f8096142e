Partial Public Class approver

#Region "Upper Layer Functions"

#End Region


End Class
