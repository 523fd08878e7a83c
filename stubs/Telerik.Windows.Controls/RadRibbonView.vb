' Stand-in for Telerik's WPF controls: a ribbon on a WPF tab control (Themes/Generic.xaml).
''' <summary>A ribbon: its tabs (RadRibbonTab), with the application button (ApplicationButtonContent)
''' that opens the Backstage, and the QuickAccessToolBar beside it.</summary>
Public Class RadRibbonView
    Inherits TabControl

    Public Shared ReadOnly ApplicationButtonContentProperty As DependencyProperty =
        DependencyProperty.Register("ApplicationButtonContent", GetType(Object), GetType(RadRibbonView))
    Public Shared ReadOnly QuickAccessToolBarProperty As DependencyProperty =
        DependencyProperty.Register("QuickAccessToolBar", GetType(QuickAccessToolBar), GetType(RadRibbonView))
    Public Shared ReadOnly BackstageProperty As DependencyProperty =
        DependencyProperty.Register("Backstage", GetType(RadRibbonBackstage), GetType(RadRibbonView))

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RadRibbonView), New FrameworkPropertyMetadata(GetType(RadRibbonView)))
    End Sub

    Public Property ApplicationButtonContent As Object
        Get
            Return GetValue(ApplicationButtonContentProperty)
        End Get
        Set(value As Object)
            SetValue(ApplicationButtonContentProperty, value)
        End Set
    End Property

    Public Property QuickAccessToolBar As QuickAccessToolBar
        Get
            Return CType(GetValue(QuickAccessToolBarProperty), QuickAccessToolBar)
        End Get
        Set(value As QuickAccessToolBar)
            SetValue(QuickAccessToolBarProperty, value)
        End Set
    End Property

    Public Property Backstage As RadRibbonBackstage
        Get
            Return CType(GetValue(BackstageProperty), RadRibbonBackstage)
        End Get
        Set(value As RadRibbonBackstage)
            SetValue(BackstageProperty, value)
        End Set
    End Property
End Class
