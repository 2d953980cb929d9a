''' <summary>
''' Shows a UTC date in local time using the culture's full date/time pattern.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(Date), GetType(String))> Public Class UtcToLocalFullDateTimeConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        'full date, full time
        'parameter of "short" makes short time, so "username, 1 June 2011, 2.59 PM" or "username, 1 June 2011, 14:59"

        If value Is Nothing Then
            Return Nothing
        End If

        Dim showShort As Boolean = False
        If Not parameter Is Nothing Then
            ' Unlike the substring test elsewhere, the parameter must be exactly "short" (case
            ' ignored). "f" gives long date with short time, and "F" gives long date with long
            ' time.
            If parameter.ToString.Equals("short", StringComparison.InvariantCultureIgnoreCase) Then
                showShort = True
            End If
        End If

        Try
            Dim utcDate As Date = CType(value, Date)
            ' Date.MinValue means "no date" and shows nothing rather than year 1.
            If utcDate <= Date.MinValue Then
                'This class uses MinValue as a flag for DateTime Now that *will not* start being applied.
                Return Nothing
            End If

            Dim ld As Date = utcDate.ToLocalTime
            Return ld.ToString(If(showShort, "f", "F"))

        Catch ex As Exception
            ' A non-Date value or any other failure shows empty text.
            Return ""
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return System.Windows.Data.Binding.DoNothing

    End Function
End Class
