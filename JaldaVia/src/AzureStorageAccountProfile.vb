''' <summary>
''' Holds five plain settings describing a storage account, with no validation or behavior.
''' </summary>
Public Class AzureStorageAccountProfile
    Public Property AccountType As Integer
    Public Property AccountName As String
    Public Property AccessName As String
    Public Property Reg1 As String
    Public Property Reg2 As String
End Class
