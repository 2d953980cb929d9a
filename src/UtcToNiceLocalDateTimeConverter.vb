''' <summary>
''' Builds a local date-and-time string from a Date after ToLocalTime. The parameter is searched for
''' "short", which drops seconds by using the short time string, and for "datefirst", which puts the
''' date before the time; both can appear together. The date uses the culture's long date pattern
''' with month names shortened. When that pattern has no day name, the abbreviated day is added
''' beside the date in time-first order, or before the time in date-first order. Nothing gives
''' Nothing, failures give an empty string, and converting back does nothing.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(Date), GetType(String))> Public Class UtcToNiceLocalDateTimeConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        'source: Nice Local Day: "Sunday 10th March" (or without ordinal "10"
        'parameter of "short" gives " 3:30 PM", as opposed to the usual " 3:30:21 PM"
        'parameter of "datefirst" gives " 10/03 3:30:21 PM", as opposed to the usual " 3:30:21 PM Sun 10/03"

        If value Is Nothing Then
            Return Nothing
        End If

        Dim trimSecs As Boolean = False
        Dim putDateFirst As Boolean = False

        If Not parameter Is Nothing Then
            If parameter.ToString.IndexOf("short", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                trimSecs = True
            End If

            If parameter.ToString.IndexOf("datefirst", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                putDateFirst = True
            End If

        End If

        Try
            Dim utcDate As Date = CType(value, Date)

            Dim ld As Date = utcDate.ToLocalTime
            Dim ldateStr As String
            Dim sdf As System.Globalization.DateTimeFormatInfo
            sdf = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

            'adding short months
            ldateStr = sdf.LongDatePattern.Replace("MMMM", "MMM") ' Thu, 05 Feb 2015

            Dim ltimeStr As String = If(trimSecs, ld.ToShortTimeString, ld.ToLongTimeString)
            If ldateStr.Contains("ddd") Then
                'eg "10 October 2011"	
                If putDateFirst Then
                    Return ld.ToString(ldateStr) & ", " & ltimeStr
                End If
                Return ltimeStr & ", " & ld.ToString(ldateStr)
            Else
                'eg "2011 October 10"	
                If putDateFirst Then
                    Return ld.ToString(ldateStr) & ", " & ld.ToString("ddd") & " " & ltimeStr
                End If
                Return ltimeStr & ", " & ld.ToString("ddd") & " " & ld.ToString(ldateStr)
            End If

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return System.Windows.Data.Binding.DoNothing

    End Function
End Class
