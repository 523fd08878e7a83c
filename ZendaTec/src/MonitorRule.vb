Imports System.Runtime.Serialization
''' <summary>
''' A rule of a monitored root: the subfolder masks and file masks whose changes the journal
''' service passes on. Masks are upper case and compared with Like; within a rule the last mask that
''' matches decides, and an Exclude mask turns the match off.
''' </summary>
<DataContract>
Public Class MonitorRule
    <Flags> Public Enum MonitorRule_Flags As Int32
        None = 0
        ''' <summary>The subfolder masks cover every folder below them too.</summary>
        DoSubs = &H1
        ''' <summary>Changes of permissions are returned.</summary>
        WantsGotAccess = &H2
        IgnoreFirstSeg = &H4
        RemoveExtraneous = &H8
        ''' <summary>Changes of open files pass without a lock for the file.</summary>
        IgnoreFileLocks = &H10
    End Enum

    <DataContract>
    Public Class TFileMask
        <DataMember(Order:=1)> Public Property Mask As String
        <DataMember(Order:=2)> Public Property Exclude As Boolean
    End Class

    <DataContract>
    Public Class TSubfolder
        ''' <summary>A folder below the root, with leading and trailing backslash, such as \DATA\.</summary>
        <DataMember(Order:=1)> Public Property SubfolderMask As String
        <DataMember(Order:=2)> Public Property Exclude As Boolean
    End Class

    ''' <summary>The rule's one-based position in the job.</summary>
    <DataMember(Order:=1)> Public Property RuleNumber As Int32
    <DataMember(Order:=2)> Public Property Flags As MonitorRule_Flags
    <DataMember(Order:=3)> Public Property IncludeAttr As MELRADEXEnumLib.WinAPIs.FileAttributes
    <DataMember(Order:=4)> Public Property ExcludeAttr As MELRADEXEnumLib.WinAPIs.FileAttributes
    ''' <summary>What the rule matches is left out.</summary>
    <DataMember(Order:=5)> Public Property Skip As Boolean
    <DataMember(Order:=6)> Public Property FileMasks As TFileMask()
    <DataMember(Order:=7)> Public Property Subfolders As TSubfolder()

    Public ReadOnly Property ProcessSubfolders As Boolean
        Get
            Return (Flags And MonitorRule_Flags.DoSubs) <> 0
        End Get
    End Property

    Public ReadOnly Property ReturnPermissionChanges As Boolean
        Get
            Return (Flags And MonitorRule_Flags.WantsGotAccess) <> 0
        End Get
    End Property
End Class
