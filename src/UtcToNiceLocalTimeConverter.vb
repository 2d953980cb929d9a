''' <summary>
''' Shows a Date as the short local time string, such as "3:30 PM" under en-US, after ToLocalTime,
''' which treats an unspecified Kind as UTC. The parameter is ignored; Nothing gives Nothing, a
''' value that cannot be cast to Date gives an empty string, and converting back does nothing.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(Date), GetType(String))> Public Class UtcToNiceLocalTimeConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        'Nice Local Day: " 3:30 PM"
        'parameter not used

        If value Is Nothing Then
            Return Nothing
        End If

        Try
            Dim utcDate As Date = CType(value, Date)
            Dim ld As Date = utcDate.ToLocalTime
            Return ld.ToShortTimeString
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
