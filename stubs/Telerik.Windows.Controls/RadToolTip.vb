' Stand-in for Telerik's WPF controls: a WPF tool tip placed by Position.
Imports System.Windows.Controls.Primitives

''' <summary>A tool tip; Position (Top..., Bottom..., Left, Right) sets where it opens.</summary>
Public Class RadToolTip
    Inherits ToolTip

    Public Property Position As String
        Get
            Return m_Position
        End Get
        Set(value As String)
            m_Position = value
            If value.StartsWith("Top") Then
                Placement = PlacementMode.Top
            ElseIf value.StartsWith("Bottom") Then
                Placement = PlacementMode.Bottom
            ElseIf value = "Left" Then
                Placement = PlacementMode.Left
            ElseIf value = "Right" Then
                Placement = PlacementMode.Right
            Else
                Placement = PlacementMode.Mouse
            End If
        End Set
    End Property
    Private m_Position As String = ""
End Class
