' Stand-in for Telerik's WPF controls: a ribbon button that opens its DropDownContent in a WPF popup.
Imports System.Windows.Controls.Primitives

''' <summary>A ribbon button whose click opens or closes DropDownContent (IsOpen) before its Command runs.
''' A click outside closes it, and so does a click on a button inside unless KeepOpen; DropDownClosed
''' follows each close.</summary>
Public Class RadRibbonDropDownButton
    Inherits RadRibbonButton

    Public Shared ReadOnly IsOpenProperty As DependencyProperty =
        DependencyProperty.Register("IsOpen", GetType(Boolean), GetType(RadRibbonDropDownButton), New PropertyMetadata(False, AddressOf OnIsOpenChanged))
    Public Shared ReadOnly DropDownClosedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("DropDownClosed", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RadRibbonDropDownButton))

    Private ReadOnly m_Popup As New Popup With {.StaysOpen = False, .Placement = PlacementMode.Bottom}

    Public Sub New()
        m_Popup.PlacementTarget = Me
        AddHandler m_Popup.Closed, Sub() IsOpen = False
        m_Popup.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf OnDropDownClick))
        AddLogicalChild(m_Popup)
    End Sub

    ''' <summary>
    ''' The getter returns the Border this stub wraps around the content, not the value that was
    ''' set, and a value that is not a UIElement fails the cast; Telerik's DropDownContent accepts
    ''' and returns any object.
    ''' </summary>
    Public Property DropDownContent As Object
        Get
            Return m_Popup.Child
        End Get
        Set(value As Object)
            m_Popup.Child = New Border With {.Child = DirectCast(value, UIElement), .Background = SystemColors.MenuBrush,
                                             .BorderBrush = SystemColors.ActiveBorderBrush, .BorderThickness = New Thickness(1)}
        End Set
    End Property

    Public Property KeepOpen As Boolean

    Public Property IsOpen As Boolean
        Get
            Return CBool(GetValue(IsOpenProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsOpenProperty, value)
        End Set
    End Property

    Public Custom Event DropDownClosed As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(DropDownClosedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(DropDownClosedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Protected Overrides Sub OnClick()
        IsOpen = Not IsOpen
        MyBase.OnClick()
    End Sub

    Private Sub OnDropDownClick(sender As Object, e As RoutedEventArgs)
        If Not KeepOpen AndAlso TypeOf e.OriginalSource Is Button Then IsOpen = False
    End Sub

    Private Shared Sub OnIsOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Button = DirectCast(d, RadRibbonDropDownButton)
        Button.m_Popup.IsOpen = CBool(e.NewValue)
        If Not CBool(e.NewValue) Then Button.RaiseEvent(New RoutedEventArgs(DropDownClosedEvent, Button))
    End Sub
End Class
