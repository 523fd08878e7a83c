' Turns a scheduler service status into one of four bitmap resources for a WPF binding. All four
' pending states share the "SchedulerUnknown" image. Paused, Running and Stopped each get their
' own image. Any other value also gets "SchedulerUnknown".
Imports System.Windows.Data
Imports System.ServiceProcess
Imports System.Windows.Media.Imaging
Imports MELRADEXWPFLib
Imports DorleTra


Public Class ServerListImageConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object,
           culture As System.Globalization.CultureInfo) _
           As Object Implements System.Windows.Data.IValueConverter.Convert
        '
        '
        Try
            ' A null value leaves the result as Nothing, so the binding shows no image.
            Convert = Nothing
            If value Is Nothing Then
                Exit Try

            End If

            ' Example: the -1 that SchedulerStatus returns on failure matches no named case and
            ' falls to Case Else, giving "SchedulerUnknown". A value that cannot convert to the
            ' enum throws and is caught, which returns Nothing.
            Select Case CType(value, ServiceControllerStatus)
                Case ServiceControllerStatus.StartPending, ServiceControllerStatus.StopPending,
                    ServiceControllerStatus.ContinuePending, ServiceControllerStatus.PausePending
                    Convert = DirectCast(Application.Current.Resources("SchedulerUnknown"), BitmapImage)
                Case ServiceControllerStatus.Paused
                    Convert = DirectCast(Application.Current.Resources("SchedulerPaused"), BitmapImage)
                Case ServiceControllerStatus.Running
                    Convert = DirectCast(Application.Current.Resources("SchedulerRunning"), BitmapImage)
                Case ServiceControllerStatus.Stopped
                    Convert = DirectCast(Application.Current.Resources("SchedulerStopped"), BitmapImage)
                Case Else
                    Convert = DirectCast(Application.Current.Resources("SchedulerUnknown"), BitmapImage)
            End Select

        Catch ex As Exception
            Convert = Nothing
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
           culture As System.Globalization.CultureInfo) _
           As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' The binding is one-way only, because an image cannot be mapped back to a status.
        Throw New NotSupportedException()
    End Function
End Class
