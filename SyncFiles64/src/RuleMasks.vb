''' <summary>
''' The subfolder and file masks of one rule. Masks are separated by ";" and a mask that starts
''' with "-" excludes; where several masks match, the last one decides. Subfolders are written
''' from the root, as "\Docs\"; file masks take the wildcards "*" and "?".
''' </summary>
Friend Class RuleMasks

    ''' <summary>One subfolder mask: the folder path from the root, ending in "\".</summary>
    Friend Class DirMaskEntry
        Public DirPath As String
        Public Exclude As Boolean
    End Class

    Private m_AllDirMasks As String = "\"
    Private m_AllFileMasks As String = "*"
    Private m_FileMasks As New List(Of String)
    Private m_DirMasks As New List(Of DirMaskEntry)
    Private m_DoSubs As Boolean
    Private m_IgnoreCase As Boolean
    Private m_FolderNamesByFileMasks As Boolean
    Private m_Recursive As Boolean

    ''' <param name="SubDirs">The subfolder masks, "\" for the root.</param>
    ''' <param name="FileMasks">The file masks, "*" for every file.</param>
    ''' <param name="DoSubs">True when the folders below each subfolder mask are included too.</param>
    ''' <param name="IgnoreCase">True to compare names and masks in upper case.</param>
    ''' <param name="FolderNamesByFileMasks">True when a folder must also match the file masks by its name.</param>
    ''' <param name="Recursive">True when a subfolder mask matches that folder at any depth.</param>
    Public Sub Initialize(ByVal SubDirs As String, ByVal FileMasks As String, ByVal DoSubs As Boolean, ByVal IgnoreCase As Boolean, ByVal FolderNamesByFileMasks As Boolean, ByVal Recursive As Boolean)
        m_AllDirMasks = SubDirs
        m_AllFileMasks = FileMasks
        m_DoSubs = DoSubs
        m_IgnoreCase = IgnoreCase
        m_FolderNamesByFileMasks = FolderNamesByFileMasks
        m_Recursive = Recursive
        m_FileMasks.Clear()
        m_DirMasks.Clear()
        For Each Mask As String In FileMasks.Split(";"c)
            If Len(Mask.Trim) > 0 Then m_FileMasks.Add(Mask.Trim)
        Next
        For Each Mask As String In SubDirs.Split(";"c)
            Dim Entry As New DirMaskEntry With {.DirPath = Mask.Trim}
            If Len(Entry.DirPath) = 0 Then Continue For
            If Entry.DirPath.StartsWith("-") Then
                Entry.Exclude = True
                Entry.DirPath = Entry.DirPath.Substring(1)
            End If
            If Not Entry.DirPath.StartsWith("\") Then Entry.DirPath = "\" & Entry.DirPath
            If Not Entry.DirPath.EndsWith("\") Then Entry.DirPath &= "\"
            m_DirMasks.Add(Entry)
        Next
    End Sub

    Public ReadOnly Property AllDirMasks As String
        Get
            Return m_AllDirMasks
        End Get
    End Property

    Public ReadOnly Property AllFileMasks As String
        Get
            Return m_AllFileMasks
        End Get
    End Property

    Public ReadOnly Property ProcessSubDirs As Boolean
        Get
            Return m_DoSubs
        End Get
    End Property

    Public ReadOnly Property FileMaskCount As Integer
        Get
            Return m_FileMasks.Count
        End Get
    End Property

    ''' <summary>The file mask Index (from 1) as written, with its "-" if it excludes.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As String
        Get
            Return m_FileMasks(Index - 1)
        End Get
    End Property

    Public ReadOnly Property FileMaskUppercase(ByVal Index As Integer) As String
        Get
            Return m_FileMasks(Index - 1).ToUpperInvariant
        End Get
    End Property

    Public ReadOnly Property SubDirCount As Integer
        Get
            Return m_DirMasks.Count
        End Get
    End Property

    ''' <summary>The subfolder mask Index (from 1).</summary>
    Public ReadOnly Property DirMask(ByVal Index As Integer) As DirMaskEntry
        Get
            Return m_DirMasks(Index - 1)
        End Get
    End Property

    ''' <summary>True when the last file mask that matches the name includes it; "*.*" matches every name.</summary>
    Public Function TestFileMasks(ByVal FileName As String) As Boolean
        Dim Found As Boolean = False
        Dim Name As String = If(m_IgnoreCase, FileName.ToUpperInvariant, FileName)
        For Each Mask As String In m_FileMasks
            Dim Exclude As Boolean = Mask.StartsWith("-")
            If Exclude Then Mask = Mask.Substring(1)
            If m_IgnoreCase Then Mask = Mask.ToUpperInvariant
            If Mask = "*.*" OrElse Name Like Mask Then Found = Not Exclude
        Next
        Return Found
    End Function

    ''' <summary>True when the files of Subfolder ("\" or "\Docs\") fall under the last subfolder mask that matches it.</summary>
    Public Function MaskIncludesSubfolder(ByVal Subfolder As String) As Boolean
        Dim Found As Boolean = False
        For Each Entry As DirMaskEntry In m_DirMasks
            If Covers(Entry.DirPath, Subfolder) Then Found = Not Entry.Exclude
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Tests the folder FileName found in Subfolder. True when the rule covers the folder itself,
    ''' or when it leads down to a subfolder mask; IsParentDir is then set True (and never cleared,
    ''' so that the tests of several rules add up). A delete-selection rule also tests the folder's
    ''' name against the file masks.
    ''' </summary>
    Public Function TestDirMasks(ByVal FileName As String, ByRef IsParentDir As Boolean, ByVal IsDeleteSelection As Boolean, ByVal Subfolder As String) As Boolean
        Dim FolderPath As String = Subfolder & FileName & "\"
        Dim Included As Boolean = MaskIncludesSubfolder(FolderPath)
        If IsDeleteSelection OrElse m_FolderNamesByFileMasks Then Included = MaskIncludesSubfolder(Subfolder) AndAlso TestFileMasks(FileName)
        If Included Then Return True
        For Each Entry As DirMaskEntry In m_DirMasks
            If Not Entry.Exclude AndAlso Entry.DirPath.Length > FolderPath.Length AndAlso Entry.DirPath.StartsWith(FolderPath, StringComparison.OrdinalIgnoreCase) Then
                IsParentDir = True
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>True when the folder NewDirectory, once added or renamed, falls under the subfolder masks.</summary>
    Public Function TestSubFolder(ByVal NewDirectory As String) As Boolean
        Return MaskIncludesSubfolder(If(NewDirectory.EndsWith("\"), NewDirectory, NewDirectory & "\"))
    End Function

    ''' <summary>
    ''' True when the mask DirPath covers Folder: the same folder, or with subfolders any folder
    ''' below it; a recursive mask also matches the same folder at any depth.
    ''' </summary>
    Private Function Covers(ByVal DirPath As String, ByVal Folder As String) As Boolean
        Dim Compare As StringComparison = If(m_IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        If m_Recursive Then
            If m_DoSubs Then Return Folder.IndexOf(DirPath, Compare) >= 0
            Return Folder.EndsWith(DirPath, Compare)
        End If
        If m_DoSubs Then Return Folder.StartsWith(DirPath, Compare)
        Return String.Equals(Folder, DirPath, Compare)
    End Function
End Class
