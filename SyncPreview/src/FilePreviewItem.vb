Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' One preview row per file. Setters raise PropertyChanged only when the stored value actually
''' changes, so bound grid cells are not refreshed for no-op writes. Per-path details for the same
''' file live in FileDetailsForPaths.
''' </summary>
Public Class FilePreviewItem
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Every setter in this class ends in OnPropertyChanged, which raises this event with Me as
    ''' sender. A grid bound to the item subscribes here, and its handlers run synchronously inside
    ''' the setter that changed the value.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as literal strings, so renaming a property means updating its
    ''' string here too, or bindings stop refreshing.
    ''' </summary>
    Private Sub OnPropertyChanged(propName As String)
        ' RaiseEvent does nothing when no handler is attached, so items built before they are
        ' bound cost only their field writes. A new args object is made for each call, and the
        ' name is not checked against the real properties.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Strings start as "" so a new item reads empty text rather than Nothing. Because of the
    ''' equality rule in the setters, Nothing can be stored only over a value that is not empty.
    ''' </summary>
    Private m_FileName As String = ""
    ''' <summary>
    ''' Numeric fields start at 0, so assigning 0 to a new item is a no-op write and raises no
    ''' notification. A binding sees only values that differ from these defaults.
    ''' </summary>
    Private m_RelationId As Integer = 0
    Private m_FileId As Integer = 0
    Private m_NodeId As Integer = 0
    Private m_ScheduleId As Integer = 0
    Private m_EventId As Integer = 0
    Private m_RuleNum As Integer = 0
    Private m_ArchiveFileVerNum As Integer = 0
    Private m_Method As String = ""
    Private m_SubFolder As String = ""
    Private m_DestRootIndexes As New List(Of Integer)
    Private m_USN As String = ""
    Private m_QID As String = ""
    Private m_NewFileName As String = ""
    Private m_NewNodeId As Integer = 0
    Private m_TriggerRootIdx As Integer = 0
    Private m_ArchiveVerPrior As Integer = 0
    Private m_FileHistoryFlags As Integer = 0
    Private m_ArchiveType As Integer = 0
    Private m_NumVersions As Integer = 0
    Private m_ArchiveSelVerNum As Integer = 0
    Private m_CollIndex As Integer = 0
    Private m_Style As String = ""
    ''' <summary>
    ''' HasOverrides is stored, not computed. Nothing in this class reads the override flags of the
    ''' entries in FileDetailsForPaths, so it keeps its assigned value when those entries change.
    ''' </summary>
    Private m_HasOverrides As Boolean = False
    Private m_SourceRootIdx As Integer = 0
    ''' <summary>
    ''' The default 0 has no directory bit, so a new item's FileIcon resolves to the FileIcon
    ''' resource.
    ''' </summary>
    Private m_FileAttrs As Integer = 0

    Public Property FileName As String
        Get
            Return m_FileName
        End Get
        Set(value As String)
            ' VB string "=" treats Nothing and "" as equal, so assigning Nothing over the default
            ' "" exits early and the field stays "". The same applies to the other string setters.
            If m_FileName = value Then Exit Property
            ' The field is written before the event is raised, so a handler that reads FileName
            ' back gets the new name.
            m_FileName = value
            OnPropertyChanged("FileName")
        End Set
    End Property

    Public Property RelationId As Integer
        Get
            Return m_RelationId
        End Get
        Set(value As Integer)
            ' Comparing before writing means that refilling an existing row with the same ids
            ' raises nothing. A refresh of the whole list then redraws only the cells whose values
            ' differ.
            If m_RelationId = value Then Exit Property
            m_RelationId = value
            OnPropertyChanged("RelationId")
        End Set
    End Property

    Public Property FileId As Integer
        Get
            Return m_FileId
        End Get
        Set(value As Integer)
            If m_FileId = value Then Exit Property
            m_FileId = value
            OnPropertyChanged("FileId")
        End Set
    End Property

    Public Property NodeId As Integer
        Get
            Return m_NodeId
        End Get
        Set(value As Integer)
            If m_NodeId = value Then Exit Property
            m_NodeId = value
            OnPropertyChanged("NodeId")
        End Set
    End Property

    Public Property ScheduleId As Integer
        Get
            Return m_ScheduleId
        End Get
        Set(value As Integer)
            If m_ScheduleId = value Then Exit Property
            m_ScheduleId = value
            OnPropertyChanged("ScheduleId")
        End Set
    End Property

    Public Property EventId As Integer
        Get
            Return m_EventId
        End Get
        Set(value As Integer)
            If m_EventId = value Then Exit Property
            m_EventId = value
            OnPropertyChanged("EventId")
        End Set
    End Property

    Public Property SourceRootIdx As Integer
        Get
            Return m_SourceRootIdx
        End Get
        Set(value As Integer)
            ' The index is kept as given; no range check is made, so a negative or out-of-range
            ' index is stored and raised like any other value.
            If m_SourceRootIdx = value Then Exit Property
            m_SourceRootIdx = value
            OnPropertyChanged("SourceRootIdx")
        End Set
    End Property

    Public Property RuleNum As Integer
        Get
            Return m_RuleNum
        End Get
        Set(value As Integer)
            If m_RuleNum = value Then Exit Property
            m_RuleNum = value
            OnPropertyChanged("RuleNum")
        End Set
    End Property

    Public Property ArchiveFileVerNum As Integer
        Get
            Return m_ArchiveFileVerNum
        End Get
        Set(value As Integer)
            If m_ArchiveFileVerNum = value Then Exit Property
            m_ArchiveFileVerNum = value
            OnPropertyChanged("ArchiveFileVerNum")
        End Set
    End Property

    Public Property Method As String
        Get
            Return m_Method
        End Get
        Set(value As String)
            If m_Method = value Then Exit Property
            m_Method = value
            OnPropertyChanged("Method")
        End Set
    End Property

    Public Property SubFolder As String
        Get
            Return m_SubFolder
        End Get
        Set(value As String)
            If m_SubFolder = value Then Exit Property
            m_SubFolder = value
            OnPropertyChanged("SubFolder")
        End Set
    End Property

    Public Property USN As String
        Get
            Return m_USN
        End Get
        Set(value As String)
            If m_USN = value Then Exit Property
            m_USN = value
            OnPropertyChanged("USN")
        End Set
    End Property

    Public Property QID As String
        Get
            Return m_QID
        End Get
        Set(value As String)
            If m_QID = value Then Exit Property
            m_QID = value
            OnPropertyChanged("QID")
        End Set
    End Property

    Public Property NewFileName As String
        Get
            Return m_NewFileName
        End Get
        Set(value As String)
            If m_NewFileName = value Then Exit Property
            m_NewFileName = value
            OnPropertyChanged("NewFileName")
        End Set
    End Property

    Public Property NewNodeId As Integer
        Get
            Return m_NewNodeId
        End Get
        Set(value As Integer)
            If m_NewNodeId = value Then Exit Property
            m_NewNodeId = value
            OnPropertyChanged("NewNodeId")
        End Set
    End Property

    Public Property TriggerRootIdx As Integer
        Get
            Return m_TriggerRootIdx
        End Get
        Set(value As Integer)
            If m_TriggerRootIdx = value Then Exit Property
            m_TriggerRootIdx = value
            OnPropertyChanged("TriggerRootIdx")
        End Set
    End Property

    Public Property ArchiveVerPrior As Integer
        Get
            Return m_ArchiveVerPrior
        End Get
        Set(value As Integer)
            If m_ArchiveVerPrior = value Then Exit Property
            m_ArchiveVerPrior = value
            OnPropertyChanged("ArchiveVerPrior")
        End Set
    End Property

    Public Property FileHistoryFlags As Integer
        Get
            Return m_FileHistoryFlags
        End Get
        Set(value As Integer)
            If m_FileHistoryFlags = value Then Exit Property
            m_FileHistoryFlags = value
            ' Only one name is raised here because, unlike FileAttrs, no computed property reads
            ' these flags.
            OnPropertyChanged("FileHistoryFlags")
        End Set
    End Property

    Public Property ArchiveType As Integer
        Get
            Return m_ArchiveType
        End Get
        Set(value As Integer)
            If m_ArchiveType = value Then Exit Property
            m_ArchiveType = value
            OnPropertyChanged("ArchiveType")
        End Set
    End Property

    Public Property NumVersions As Integer
        Get
            Return m_NumVersions
        End Get
        Set(value As Integer)
            ' NumVersions and ArchiveSelVerNum are set independently. Neither setter checks that
            ' the selected version lies within the count, so each keeps whatever integer it is
            ' given.
            If m_NumVersions = value Then Exit Property
            m_NumVersions = value
            OnPropertyChanged("NumVersions")
        End Set
    End Property

    Public Property ArchiveSelVerNum As Integer
        Get
            Return m_ArchiveSelVerNum
        End Get
        Set(value As Integer)
            If m_ArchiveSelVerNum = value Then Exit Property
            m_ArchiveSelVerNum = value
            OnPropertyChanged("ArchiveSelVerNum")
        End Set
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

    Public Property HasOverrides As Boolean
        Get
            Return m_HasOverrides
        End Get
        Set(value As Boolean)
            ' Boolean setter follows the same early-exit rule as the other setters.
            If value = m_HasOverrides Then Exit Property
            ' The field is updated before notifying, as in every other setter, so listeners always
            ' read the new value.
            m_HasOverrides = value
            OnPropertyChanged("HasOverrides")
        End Set
    End Property

    ''' <summary>
    ''' FileIcon is computed from FileAttrs, so both names are raised here. Without the second
    ''' notification the icon column would keep the old image.
    ''' </summary>
    Public Property FileAttrs As Integer
        Get
            Return m_FileAttrs
        End Get
        Set(value As Integer)
            ' The early exit compares the whole integer, so a change to any bit raises both names,
            ' even a bit that FileIcon ignores.
            If value = m_FileAttrs Then Exit Property
            m_FileAttrs = value
            OnPropertyChanged("FileAttrs")
            OnPropertyChanged("FileIcon")
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object because the resource is returned as stored, with no cast; the binding target
    ''' decides how to render it.
    ''' </summary>
    Public ReadOnly Property FileIcon As Object
        Get
            ' Only bit 16 decides the icon. For example, FileAttrs 48 (32 + 16) picks FolderIcon
            ' and 32 picks FileIcon. Both are looked up by key in the running application's
            ' resources on every read.
            If (FileAttrs And MELRADEX_SYNC_FILE_ATTRIBUTES.DIRECTORY) <> 0 Then
                ' Application.Current is the running WPF application, so this lookup needs one to
                ' exist. Without it, as in a bare test, reading FileIcon fails before any resource
                ' is looked up.
                Return Application.Current.Resources("FolderIcon")
            Else
                ' The lookup is fresh on every read, so replacing this resource at run time
                ' changes the image the next time the property is read, for example after a
                ' FileAttrs notification.
                Return Application.Current.Resources("FileIcon")
            End If
        End Get
    End Property

    ''' <summary>
    ''' The dictionary instance is fixed once the object is created, but its entries can change
    ''' freely. Adding or removing entries raises no change notification, and Add throws on a
    ''' duplicate integer key.
    ''' </summary>
    Public ReadOnly Property FileDetailsForPaths As New Dictionary(Of Integer, FileDetailsForPath)
End Class
