Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Telerik.Windows.Data

''' <summary>
''' Details of one file under one root path: dates, size, attributes, planned action and override
''' state. Text properties (…Str) are derived from the raw fields, and each setter also raises the
''' name of the matching text property.
''' </summary>
Public Class FileDetailsForPath
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Public Property DestRootIdx As Integer
        Get
            Return m_DestRootIdx
        End Get
        Set(value As Integer)
            ' Unlike CreateDate and FileSize, this setter skips the notification when the value is
            ' unchanged.
            If value = m_DestRootIdx Then Exit Property
            m_DestRootIdx = value
            OnPropertyChanged("DestRootIdx")
        End Set
    End Property
    Private m_DestRootIdx As Integer = 0


    Public Property RootPath As String
        Get
            Return m_RootPath
        End Get
        Set(value As String)
            If m_RootPath = value Then Exit Property
            m_RootPath = value
            OnPropertyChanged("RootPath")
        End Set
    End Property

    Public Property ModDate As Date
        Get
            Return m_ModDate
        End Get
        Set(value As Date)
            If m_ModDate = value Then Exit Property
            m_ModDate = value
            OnPropertyChanged("ModDate")
            OnPropertyChanged("ModDateStr")
        End Set
    End Property
    ''' <summary>
    ''' Dates at or before 1/1/1900 show as blank. That is also the field default, so a date that
    ''' was never set appears empty rather than as 1900. Text uses the current culture's default
    ''' Date format.
    ''' </summary>
    Public ReadOnly Property ModDateStr As String
        Get
            If m_ModDate <= #1/1/1900# Then Return String.Empty
            Return m_ModDate.ToString
        End Get
    End Property

    Public Property CreateDate As Date
        Get
            Return m_CreateDate
        End Get
        Set(value As Date)
            ' No equality check here, so every assignment raises both notifications, even with the
            ' same value.
            m_CreateDate = value
            OnPropertyChanged("CreateDate")
            OnPropertyChanged("CreateDateStr")
        End Set
    End Property
    Public ReadOnly Property CreateDateStr As String
        Get
            If m_CreateDate <= #1/1/1900# Then Return String.Empty
            Return m_CreateDate.ToString
        End Get
    End Property

    Public Property Flags As Integer
        Get
            Return m_Flags
        End Get
        Set(value As Integer)
            If value = m_Flags Then Exit Property
            m_Flags = value
            m_FileActionStr = String.Empty
            OnPropertyChanged("Flags")
            OnPropertyChanged("FileActionStr")
            ' IsOverridden is read from the override bit of Flags, so it must be raised whenever
            ' Flags changes.
            OnPropertyChanged("IsOverridden")
        End Set
    End Property

    Public Property FileSize As Long
        Get
            Return m_FileSize
        End Get
        Set(value As Long)
            ' Always notifies, even when the size is unchanged.
            m_FileSize = value
            OnPropertyChanged("FileSize")
            OnPropertyChanged("FileSizeStr")
        End Set
    End Property
    Public ReadOnly Property FileSizeStr As String
        Get
            ' Formatted again on every read from the current m_FileSize, so no cached text can go
            ' stale.
            Return cMELRADEX.MELRADEX_FormatByteCount(m_FileSize, False, False, False)
        End Get
    End Property


    Public Property Attr As Integer
        Get
            Return m_Attr
        End Get
        Set(value As Integer)
            If m_Attr = value Then Exit Property
            m_Attr = value
            ' The attribute text is rebuilt before the notifications, so a binding that reads
            ' AttrStr on AttrStr's change event already gets the new text.
            SetFileAttrString()
            OnPropertyChanged("Attr")
            OnPropertyChanged("AttrStr")
            OnPropertyChanged("FileIcon")
        End Set
    End Property
    Public ReadOnly Property AttrStr As String
        Get
            Return m_AttrStr
        End Get
    End Property

    Public Property FileAction As Integer
        Get
            Return m_FileAction
        End Get
        Set(value As Integer)
            If value = m_FileAction Then Exit Property
            m_FileAction = value
            ' An empty m_FileActionStr means "not computed yet". Clearing it makes the next
            ' FileActionStr read rebuild the text from the new action code.
            m_FileActionStr = String.Empty
            OnPropertyChanged("FileAction")
            OnPropertyChanged("FileActionStr")
        End Set
    End Property
    Public ReadOnly Property FileActionStr As String
        Get
            ' Lazy build. It runs only when the text is empty, so the message lookup happens once
            ' per change of action or source state.
            If String.IsNullOrEmpty(m_FileActionStr) Then SetFileActionString()
            Return m_FileActionStr
        End Get
    End Property

    Public Property IsSourcePath As Boolean
        Get
            Return m_IsSource
        End Get
        Set(value As Boolean)
            If value = m_IsSource Then Exit Property
            ' A source path always shows the Source text whatever FileAction holds. Clearing on
            ' False lets the next read fall back to the action code.
            If value Then
                m_FileActionStr = MELRADEX_Msg(5419) 'Source
            Else
                m_FileActionStr = String.Empty
            End If

            m_IsSource = value
            OnPropertyChanged("IsSourcePath")
            OnPropertyChanged("FileActionStr")
        End Set
    End Property

    Public Property WasBuiltFromVersion As Boolean
        Get
            Return m_WasBuiltFromVersion
        End Get
        Set(value As Boolean)
            If value = m_WasBuiltFromVersion Then Exit Property
            m_WasBuiltFromVersion = value
            OnPropertyChanged("WasBuiltFromVersion")
        End Set
    End Property

    Public ReadOnly Property IsOverridden As Boolean
        Get
            Return (Flags And MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE) <> 0
        End Get
    End Property

    Public Property Style As String
        Get
            Return m_Style
        End Get
        Set(value As String)
            If m_Style = value Then Exit Property
            m_Style = value
            OnPropertyChanged("Style")
        End Set
    End Property

    Private m_RootPath As String = ""
    Private m_ModDate As Date = #1/1/1900#
    Private m_CreateDate As Date = #1/1/1900#
    Private m_FileSize As Long = 0
    Private m_Attr As Integer = 0
    Private m_AttrStr As String = ""
    Private m_FileAction As Integer = 0
    Private m_FileActionStr As String = ""
    Private m_Style As String = ""
    Private m_Flags As Integer = 0
    Private m_IsSource As Boolean = False
    Private m_WasBuiltFromVersion As Boolean = False

    Private Sub SetFileActionString()
        ' Source state takes priority over every action code.
        If IsSourcePath Then
            m_FileActionStr = MELRADEX_Msg(5419) 'Source
            Exit Sub
        End If

        FileAction = m_FileAction
        Select Case FileAction
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_UNC 'include these codes in the unchanged array
                m_FileActionStr = MELRADEX_Msg(4203) 'Unchanged
                ' An unchanged file whose override bit is set is labelled Overridden rather than
                ' Unchanged.
                If (Flags And MELRADEX_FILE_FLAGS_ENUM.MELRADEX_FFLAGS_OVERRIDE) <> 0 Then m_FileActionStr = MELRADEX_Msg(1767) 'Overridden
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_NEW_ARC_VER : m_FileActionStr = MELRADEX_Msg(6210)  'Regenerate Copy Version
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_RESTORE_ARC_COPY : m_FileActionStr = MELRADEX_Msg(5421)  'Restore Archive Copy
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_SKIP_REPLACE : m_FileActionStr = MELRADEX_Msg(5422) 'Skip file was replaced
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_SKIP_DEFERRED : m_FileActionStr = MELRADEX_Msg(5423) 'Skip file was deferred
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_SKIP_IDENTICAL : m_FileActionStr = MELRADEX_Msg(1961) 'Skip-file identical
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_ADD : m_FileActionStr = MELRADEX_Msg(726)  'Add
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_ARC_COPY : m_FileActionStr = MELRADEX_Msg(5424)  'Add Archive Copy
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_DELETE : m_FileActionStr = MELRADEX_Msg(728)  'Delete
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_UPDATE : m_FileActionStr = MELRADEX_Msg(1763)  'Update
            Case MELRADEX_FILE_ACTIONS_ENUM.MELRADEX_FA_SKIP_ARC_COPY : m_FileActionStr = MELRADEX_Msg(5425)  'Skip Archive Copy
            ' Any code not listed above, including the default 0 unless it matches a listed
            ' action, gets message 1851.
            Case Else : m_FileActionStr = MELRADEX_Msg(1851)  '? (error)
        End Select
    End Sub

    Private Sub SetFileAttrString()
        ' The text is built by appending, so it must start empty or the old attributes would be
        ' repeated.
        m_AttrStr = String.Empty
        Dim SaveRtn As Integer
        Try
            ' Each matching flag adds its label in this fixed order, whatever order the bits are
            ' in.
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.ARCHIVE) <> 0 Then m_AttrStr &= MELRADEX_Msg(5426) 'Archive, ' File has been modified, or created and has not been backed up
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.COMPRESS) <> 0 Then m_AttrStr &= MELRADEX_Msg(5427) 'Compress, '  File is compressed on disk
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.ENCRYPT) <> 0 Then m_AttrStr &= MELRADEX_Msg(5428) 'Encrypted, ' File is encrypted on disk
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.DIRECTORY) <> 0 Then m_AttrStr &= MELRADEX_Msg(5429) 'Directory, ' Item is directory 	file name not defined
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.EA) <> 0 Then m_AttrStr &= MELRADEX_Msg(5430) 'Extended Attributes, ' File has extended attributes
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.HIDDEN) <> 0 Then m_AttrStr &= MELRADEX_Msg(5431) 'Hidden, ' File is hidden
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NORMAL) <> 0 Then m_AttrStr &= MELRADEX_Msg(5432) 'Normal, 	File has no other attributes set
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.OFFLINE) <> 0 Then m_AttrStr &= MELRADEX_Msg(5433) 'Offline, ' File has been archived on storage
            ' These labels are literals, not messages, and each ends with ", " so the trim below
            ' works.
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_CI) <> 0 Then m_AttrStr &= "NW_CI, " 'Copy Inhibit, ' View only for the owner
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_DI) <> 0 Then m_AttrStr &= "NW_DI, " ' Delete Inhibit, ' Can't erase the file
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_DONT_CMPR) <> 0 Then m_AttrStr &= "NW_DONT_CMPR, " ' Do Not Compress, '	File cannot be compressed
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_IM_CMPR) <> 0 Then m_AttrStr &= "NW_IM_CMPR, " ' Immediate Compress, '	File/directory should be immediately compressed. And the directory is "dirty" if set.
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_IM_PURG) <> 0 Then m_AttrStr &= "NW_IM_PURG, " '	Immediate Purge, '	Files can not be salvaged. No copy exists in Deleted.sav
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_RI) <> 0 Then m_AttrStr &= "NW_RI, " '	Rename Inhibit, '	The file cannot be renamed (or moved).
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_SHAREABLE) <> 0 Then m_AttrStr &= "NW_SHAREABLE, " '	Shareable, ' Read/write Multi-user access is allowed. 
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.NW_TRANS) <> 0 Then m_AttrStr &= "NW_TRANS, " '	Transaction tracking, '	The file is part of a Transaction Tracking System (TTS) based group.
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.TEMP) <> 0 Then m_AttrStr &= MELRADEX_Msg(5434) 'Temporary, ' File is temporary (for internal use only and not in MSG files)
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.READONLY) <> 0 Then m_AttrStr &= MELRADEX_Msg(5435) 'Readonly, '	File is readonly
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.INVALID) <> 0 Then m_AttrStr &= MELRADEX_Msg(5436) 'Invalid, '  source file can not be accessed and must be skipped. This must only be specified when calling SPI_AddFileToArchive() to add files.
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.SYSTEM) <> 0 Then m_AttrStr &= MELRADEX_Msg(5437) 'System, File is a system file
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.MODIFIED) <> 0 Then m_AttrStr &= MELRADEX_Msg(5438) 'File has been modified (DX2 uses this internally to indicate a file that changed during the sync to skip replacement on a queue file).
            If (Attr And MELRADEX_SYNC_FILE_ATTRIBUTES.SKIPREPLACE) <> 0 Then m_AttrStr &= MELRADEX_Msg(5439) 'SkipReplace, ' SyncBakDX skip replace 

            ' This drops the trailing ", " left by the last label. For example, "NW_CI, NW_RI, "
            ' becomes "NW_CI, NW_RI". With no bits set the text stays empty.
            If m_AttrStr.Length > 2 Then m_AttrStr = m_AttrStr.Substring(0, m_AttrStr.Length - 2)
        Catch ex As Exception
            ' On an error the exception is reported and m_AttrStr keeps whatever was appended
            ' before the failure.
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(SaveRtn)
        End Try
    End Sub
End Class
