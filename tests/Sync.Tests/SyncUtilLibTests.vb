Imports SyncUtilLib

''' <summary>ValidateDB, as the services call it before anything else.</summary>
Public Class SyncUtilLibTests
    <Fact>
    Public Sub ValidateDB_DatabaseNotReachable_ReturnsFailureAndBlanksSettings()
        Dim Common = NewCommon()
        Dim Util As New MELRADEXSyncUtil(Common)
        Dim ErrorMsg As String = "", JetPath As String = "", FailServer As String = "", Reg1 As String = "", Reg2 As String = ""
        Dim Server As String = "127.0.0.1,1", DBName As String = "SyncNoSuchDatabase"
        Dim Status As Integer = Util.ValidateDB(ErrorMsg, JetPath, Server, FailServer, DBName, Reg1, Reg2, NewFolder() & "MELRADEXAdoNet.xml", 0, MELRADEXSyncUtil.PromptOptions.None)
        Util.Dispose()
        Assert.Equal(1010, Status)
        Assert.Equal("", Server & DBName)
    End Sub
End Class
