''' <summary>
''' Reports whether the operating system is 64-bit, read directly from Environment.
''' </summary>
Public Class SysInfo
    Public Shared ReadOnly Property Is64Bit As Boolean
        Get
            Return Environment.Is64BitOperatingSystem
        End Get
    End Property
End Class
