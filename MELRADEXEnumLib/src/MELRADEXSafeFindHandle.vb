''' <summary>Search handle of WinAPIs.FindFirstFile; closing it ends the search with FindClose.</summary>
Public Class MELRADEXSafeFindHandle : Inherits Microsoft.Win32.SafeHandles.SafeHandleZeroOrMinusOneIsInvalid
    Public Sub New()
        MyBase.New(True)
    End Sub

    ''' <summary>The handle's value, as traces show it.</summary>
    Public ReadOnly Property HandlePtr As IntPtr
        Get
            Return handle
        End Get
    End Property

    Protected Overrides Function ReleaseHandle() As Boolean
        Return WinAPIs.FindClose(handle)
    End Function
End Class
