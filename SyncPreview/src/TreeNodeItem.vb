' Wraps one row of the Nodes table as a bindable tree item that keeps a link to its parent item.
' The constructor copies the row's values into fields, and the setters raise change notifications
' only when a value actually differs. Path properties are built recursively up the ParentItem
' chain. Children are queried from the database on first read through the shared Nodes table, each
' child being created with this item as its parent.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
''' <summary>
''' TreeNodeItem corresponds to a relationshipname\nodename stored in the
''' db.
''' </summary>
''' <summary>
''' One row of the Nodes table. Its children are queried from the database only when Children is
''' first read.
''' </summary>
Public Class TreeNodeItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' An empty collection is what triggers the query in Children, so a node with no children
    ''' queries again on every read.
    ''' </summary>
    Dim m_Children As New ObservableCollection(Of TreeNodeItem)
    Dim m_NodeName As String
    Dim m_RelationId As Integer = 0
    Dim m_NodeId As Integer = 0
    Dim m_ParentNodeId As Integer = 0

    ''' <summary>
    ''' Only the values are copied, not the row, so later changes to the row do not show here.
    ''' ParentItem is Nothing for a root item.
    ''' </summary>
    Public Sub New(NodeRow As SyncDBLib.DBTables.NodesRow, ParentItem As TreeNodeItem)
        With NodeRow
            m_NodeName = .NodeName
            m_RelationId = .RelationId
            m_NodeId = .NodeId
            m_ParentNodeId = .ParentNodeId
            Me.ParentItem = ParentItem
        End With
    End Sub
    Public Property NodeName As String
        Get
            Return m_NodeName
        End Get
        Set(value As String)
            ' DisplayName is raised as well because it is computed from m_NodeName.
            If value <> m_NodeName Then
                m_NodeName = value
                OnPropertyChanged("NodeName")
                OnPropertyChanged("DisplayName")
            End If
        End Set
    End Property
    Public ReadOnly Property DisplayName As String
        Get
            Return cMELRADEX.MELRADEX_NoBackslashAtEnd(m_NodeName, "")
        End Get
    End Property
    Public Property RelationId As Integer
        Get
            Return m_RelationId
        End Get
        Set(value As Integer)
            If m_RelationId <> value Then
                m_RelationId = value
                OnPropertyChanged("RelationId")
            End If
        End Set
    End Property

    Public Property NodeId As Integer
        Get
            Return m_NodeId
        End Get
        Set(value As Integer)
            If m_NodeId <> value Then
                m_NodeId = value
                OnPropertyChanged("NodeId")
            End If
        End Set
    End Property

    Public Property ParentNodeId As Integer
        Get
            Return m_ParentNodeId
        End Get
        Set(value As Integer)
            If m_ParentNodeId <> value Then
                m_ParentNodeId = value
                OnPropertyChanged("ParentNodeId")
            End If
        End Set
    End Property
    Public Property ParentItem As TreeNodeItem

    Public ReadOnly Property Icon As Object

        Get
            ' The choice rests on the stored ParentNodeId, not on whether ParentItem is set.
            If ParentNodeId = 0 Then
                Return Application.Current.Resources("NewRelationIcon")
            Else
                Return Application.Current.Resources("FolderIcon")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins each item's DisplayName with backslashes, root first, so the root's own name is
    ''' included.
    ''' </summary>
    Public ReadOnly Property FullPath As String
        Get
            If ParentItem IsNot Nothing Then
                Return ParentItem.FullPath & "\" & DisplayName
            Else
                Return DisplayName
            End If
        End Get
    End Property
    ''' <summary>
    ''' The root contributes "\" and ignores its own name. Each lower level appends its raw NodeName
    ''' with no separator, so a child "A\" under the root gives "\A\", and its child "B\" gives
    ''' "\A\B\".
    ''' </summary>
    Public ReadOnly Property SubFolderPath As String
        Get
            If ParentItem IsNot Nothing Then
                Return ParentItem.SubFolderPath & m_NodeName
            Else
                Return "\"
            End If
        End Get
    End Property
    Public ReadOnly Property Children As ObservableCollection(Of TreeNodeItem)

        Get
            Try
                If m_Children.Count = 0 Then
                    ' Selects rows in the same relation whose parent is this node.
                    Dim sql As String = String.Format("Select * from Nodes Where RelationId={0} And ParentNodeId={1}", RelationId, NodeId)
                    ' The shared Nodes table receives the result and is then read directly, so
                    ' reading it right after the fill is what ties the rows to this query.
                    cAdoNet.FillDataTable(sql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, cSyncDBAccess.Tables.Nodes, 0, Nothing, Nothing, False)
                    For Each NodeRow As SyncDBLib.DBTables.NodesRow In cSyncDBAccess.Tables.Nodes
                        Dim ctrl As New TreeNodeItem(NodeRow, Me)
                        m_Children.Add(ctrl)
                    Next
                End If
            Catch ex As Exception
                ' The error is reported, and whatever children were added before the failure are
                ' still returned.
                PreviewAssertNotify(ex, "", "", MsgBoxStyle.Critical)
            End Try
            Return m_Children
        End Get
    End Property

    Private Sub OnPropertyChanged(propname As String)
        ' Empty names are dropped rather than raised.
        If Not String.IsNullOrEmpty(propname) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
