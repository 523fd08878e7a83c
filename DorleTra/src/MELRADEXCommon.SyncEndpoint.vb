Option Explicit On

Partial Public Class MELRADEXCommon
    ''' <summary>False on a server edition of Windows (ProductType ServerNT or LanmanNT of the registry's product options).</summary>
    Public ReadOnly Property IsWorkstation As Boolean
        Get
            Dim ProductType As Object = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\ProductOptions", "ProductType", "WinNT")
            Return Not {"ServerNT", "LanmanNT"}.Contains(CStr(ProductType))
        End Get
    End Property

    Public Shared Sub DeleteFileIfExists(Path As String)
        If IO.File.Exists(Path) Then IO.File.Delete(Path)
    End Sub
End Class
