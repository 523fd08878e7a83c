''' <summary>A queue that hands out its smallest item first, by the items' own ordering (a binary heap). Not thread-safe: callers lock it.</summary>
Public Class PriorityQueue(Of T As IComparable(Of T))
    Private ReadOnly m_Items As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Public Sub Enqueue(Item As T)
        m_Items.Add(Item)
        Dim Child As Integer = m_Items.Count - 1
        While Child > 0
            Dim Parent As Integer = (Child - 1) \ 2
            If m_Items(Child).CompareTo(m_Items(Parent)) >= 0 Then Exit While
            Swap(Child, Parent)
            Child = Parent
        End While
    End Sub

    ''' <summary>Removes and returns the smallest item; Nothing (the default) when the queue is empty.</summary>
    Public Function Dequeue() As T
        If m_Items.Count = 0 Then Return Nothing
        Dim First As T = m_Items(0)
        Dim Last As Integer = m_Items.Count - 1
        m_Items(0) = m_Items(Last)
        m_Items.RemoveAt(Last)
        Dim Parent As Integer = 0
        Do
            Dim Smallest As Integer = Parent
            For Each Child As Integer In {2 * Parent + 1, 2 * Parent + 2}
                If Child < m_Items.Count AndAlso m_Items(Child).CompareTo(m_Items(Smallest)) < 0 Then Smallest = Child
            Next
            If Smallest = Parent Then Exit Do
            Swap(Parent, Smallest)
            Parent = Smallest
        Loop
        Return First
    End Function

    Public Sub Clear()
        m_Items.Clear()
    End Sub

    Private Sub Swap(A As Integer, B As Integer)
        Dim Item As T = m_Items(A)
        m_Items(A) = m_Items(B)
        m_Items(B) = Item
    End Sub
End Class
