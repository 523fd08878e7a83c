''' <summary>Keeps windows on the screen.</summary>
Public Module WPFScreen
    ''' <summary>Moves Win (a Window), and shrinks it where it is larger, so that it lies within the work area
    ''' of the screen; e, the SizeChangedEventArgs of a resize, gives its new size.</summary>
    Public Sub FitOntoScreen(Win As Object, Optional e As Object = Nothing)
        Dim Window = DirectCast(Win, Window)
        Dim Area As Rect = SystemParameters.WorkArea
        Dim Size As Size = If(e Is Nothing, New Size(Window.ActualWidth, Window.ActualHeight), DirectCast(e, SizeChangedEventArgs).NewSize)
        If Size.Width > Area.Width Then Window.Width = Area.Width : Size.Width = Area.Width
        If Size.Height > Area.Height Then Window.Height = Area.Height : Size.Height = Area.Height
        If Window.Left + Size.Width > Area.Right Then Window.Left = Area.Right - Size.Width
        If Window.Top + Size.Height > Area.Bottom Then Window.Top = Area.Bottom - Size.Height
        If Window.Left < Area.Left Then Window.Left = Area.Left
        If Window.Top < Area.Top Then Window.Top = Area.Top
    End Sub
End Module
