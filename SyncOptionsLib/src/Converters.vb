' Holds WPF binding converters that turn stored option values into display values and, for the
' two-way ones, back again. Each class stands alone and shares no state with the others. Peak
' bandwidth, event delay, maximum SDU size and user name convert in both directions. The
' missed-type and default-priority converters only work one way.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports MELRADEXLicenseLib4

Public Class MissedTypeVisiblityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim RV As Object

        RV = Visibility.Collapsed
        Try
            ' Only the value 2 shows the element. Any other number or a null leaves it Collapsed.
            ' A value that cannot convert to Integer throws, is reported below, and still yields
            ' Collapsed.
            If value IsNot Nothing AndAlso CType(value, Integer) = 2 Then
                RV = Visibility.Visible
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try


        Return RV
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Throws because the resulting visibility cannot be mapped back to a number, so bindings
        ' must be one-way.
        Throw New NotSupportedException()
    End Function
End Class

Public Class PeakBandWidthConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim RV As Object

        RV = 0R
        If value IsNot Nothing Then
            ' VB's / operator gives a Double. For example, 125000 × 8 / 1000 = 1000.0.
            RV = CType(value, Integer) * 8 / 1000
        End If

        Return RV
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim RV As Object

        RV = 0
        If value IsNot Nothing Then
            ' Reverses Convert: 1000 / 8 × 1000 = 125000. CType rounds any fraction to the nearest
            ' Integer, so 0.001 gives 0.
            RV = CType((CType(value, Double) / 8) * 1000, Integer)
        End If

        Return RV
    End Function
End Class

Public Class EventDelayConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim RV As Object

        ' The seconds count is shown as a time of day on today's date. A null shows midnight.
        RV = Date.Today.AddSeconds(0)
        If value IsNot Nothing Then
            RV = Date.Today.AddSeconds(CType(value, Double))
        End If

        Return RV
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim RV As Object

        RV = 0R
        If value IsNot Nothing Then
            ' TimeOfDay drops the date part, so delays of 86400 seconds or more come back reduced.
            ' For example, 90000 seconds displays as 01:00 the next day and returns as 3600.
            RV = CType(value, Date).TimeOfDay.TotalSeconds
        End If

        Return RV
    End Function
End Class

Public Class MaxSduSizeConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim RV As Object

        RV = 0
        If value IsNot Nothing Then
            ' Divides by 1024 as a Double, so 2048 shows as 2.0. The null default stays an Integer
            ' 0.
            RV = CType(value, Integer) / 1024
        End If

        Return RV
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim RV As Object

        RV = 0
        If value IsNot Nothing Then
            ' The Integer result overflows above 2097151 kilobytes, and nothing here catches it.
            RV = CType(CType(value, Double) * 1024, Integer)
        End If

        Return RV
    End Function
End Class

Public Class DefaultPriorityConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim DefaultPriority As Integer
        Dim ConnectionPriority As Integer

        Dim RV As Object

        RV = False

        Try
            ' Any other count of values, or a missing or non-Integer item, leaves the result
            ' False.
            If values IsNot Nothing AndAlso values.Length = 2 Then
                If values(0) Is Nothing OrElse Not TypeOf values(0) Is Integer Then
                    Return RV
                End If
                If values(1) Is Nothing OrElse Not TypeOf values(1) Is Integer Then
                    Return RV
                End If

                DefaultPriority = CType(values(0), Integer)
                ConnectionPriority = CType(values(1), Integer)
                ' A default priority of 0 never matches, so the pair (0, 0) yields False while (3,
                ' 3) yields True.
                If DefaultPriority <> 0 Then
                    RV = (DefaultPriority = ConnectionPriority)
                End If
            End If
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try

        Return RV
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

Public Class UserNameConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim RV As Object

        RV = ""
        If value IsNot Nothing Then
            ' The stored string passes through the symmetric TranslateFrom routine with argument
            ' 1. ConvertBack applies TranslateTo with the same argument.
            RV = MELRADEXCrypto.Symmetric.TranslateFrom(CType(value, String), 1)
        End If

        Return RV
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim Key As String

        If value IsNot Nothing Then
            Key = CType(value, String)
        End If

        Dim RV As Object

        ' The value is converted directly here. The Key variable above takes no part in the
        ' result.
        RV = MELRADEXCrypto.Symmetric.TranslateTo(CType(value, String), 1)

        Return RV
    End Function
End Class
