' Stand-in for Telerik's WPF controls: the arguments of their routed events.
Namespace Global.Telerik.Windows
    ''' <summary>Arguments of a routed event of the controls.</summary>
    Public Class RadRoutedEventArgs
        Inherits RoutedEventArgs

        Public Sub New(routedEvent As RoutedEvent, source As Object)
            MyBase.New(routedEvent, source)
        End Sub
    End Class

    Public Delegate Sub RadRoutedEventHandler(sender As Object, e As RadRoutedEventArgs)
End Namespace
