''' <summary>
''' Turns a Date into a local date string. The value is cast to Date and moved to local time with
''' ToLocalTime, which treats an unspecified Kind as UTC. A "short" parameter, in any letter case,
''' gives the current culture's month-day pattern. Otherwise the culture's long date pattern is used
''' with full month names shortened, so en-US "dddd, MMMM d, yyyy" becomes "dddd, MMM d, yyyy"; a
''' pattern without "ddd" (which "dddd" also contains) gets the abbreviated day name in front.
''' Nothing gives Nothing, a failed cast gives an empty string, and converting back does nothing.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(Date), GetType(String))> Public Class UtcToNiceLocalDateConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        'Nice Local Date: "Sunday 10/03/2012"
        'parameter of "short" gives the month and day only, using the culture's month-day pattern

        If value Is Nothing Then
            Return Nothing
        End If

        Dim showShort As Boolean = False
        If Not parameter Is Nothing Then
            If parameter.ToString.Equals("short", StringComparison.InvariantCultureIgnoreCase) Then
                showShort = True
            End If
        End If

        Try
            Dim utcDate As Date = CType(value, Date)
            Dim ld As Date = utcDate.ToLocalTime
            If showShort Then
                Dim fmt As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.MonthDayPattern
                Return ld.ToString(fmt)
            End If

            Dim ldateStr As String
            Dim sdf As System.Globalization.DateTimeFormatInfo
            sdf = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

            'adding short months
            ldateStr = sdf.LongDatePattern.Replace("MMMM", "MMM") ' Thu, 05 Feb 2015

            If ldateStr.Contains("ddd") Then
                'eg "October 10 2011"	
                Return ld.ToString(ldateStr)
            Else
                'eg "2011 October 10"	
                Return ld.ToString("ddd") & " " & ld.ToString(ldateStr)
            End If

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return System.Windows.Data.Binding.DoNothing

    End Function
End Class
