Partial Public Class MELRADEXCommon
    ''' <summary>The parts of a path: for "\\srv\share\dir\f.txt" the server "srv", the share "\share",
    ''' the drive "\\srv\share", the folder "\dir\" and the file "f.txt"; for "C:\dir\f.txt" the drive "C:".</summary>
    Public Class MELRADEXPathParts
        Public Path As String = ""
        Public IsUNC As Boolean
        Public ServerName As String = ""
        Public ShareName As String = ""
        Public Drive As String = ""
        ''' <summary>The folder below the drive, from "\" to the last "\".</summary>
        Public Directory As String = "\"
        ''' <summary>The name after the last "\"; empty when the path ends with "\".</summary>
        Public RawFile As String = ""
        Public File As String = ""
        Public DirectoryExists As Boolean
    End Class

    ''' <summary>Splits Path into Parts.</summary>
    ''' <param name="ParseDrive">False to leave the drive (or server and share) in the folder.</param>
    ''' <param name="ConvertToUNC">True to turn a local drive path into the administrative share of this computer ("C:\dir" to "\\computer\C$\dir").</param>
    ''' <param name="Reserved1">Callers pass False; it changes nothing.</param>
    Public Sub MELRADEX_SplitPath(Path As String, ByRef Parts As MELRADEXPathParts, Options As PathPartFlags, ParseDrive As Boolean,
                                  Reserved1 As Boolean, ConvertToUNC As Boolean, Reserved2 As Boolean, Reserved3 As Boolean)
        Parts = New MELRADEXPathParts
        If ConvertToUNC AndAlso Len(Path) >= 2 AndAlso Path(1) = ":"c Then Path = "\\" & MachineName.LocalMachine.ComputerName & "\" & Path(0) & "$" & Path.Substring(2)
        Parts.Path = Path
        Parts.IsUNC = Path.StartsWith("\\")
        Dim Rest As String = Path
        If Parts.IsUNC Then
            Dim Segments = Path.Substring(2).Split("\"c)
            Parts.ServerName = Segments(0)
            If Segments.Length > 1 Then Parts.ShareName = "\" & Segments(1)
            If ParseDrive Then Parts.Drive = "\\" & Parts.ServerName & Parts.ShareName
        ElseIf ParseDrive AndAlso Len(Path) >= 2 AndAlso Path(1) = ":"c Then
            Parts.Drive = Path.Substring(0, 2)
        End If
        Rest = Path.Substring(Parts.Drive.Length)
        Dim Last As Integer = Rest.LastIndexOf("\"c)
        Parts.Directory = If(Last < 0, "\", If(Rest.StartsWith("\"), "", "\") & Rest.Substring(0, Last + 1))
        Parts.RawFile = Rest.Substring(Last + 1)
        Parts.File = Parts.RawFile
        If (Options And PathPartFlags.CheckOnly) <> 0 Then Parts.DirectoryExists = IO.Directory.Exists(Parts.Drive & Parts.Directory)
    End Sub
End Class
