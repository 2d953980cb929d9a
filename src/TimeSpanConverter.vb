''' <summary>
''' Formats a TimeSpan as text through ModGeneral.TrimmedTime. The TrimTimeParts value comes from
''' the parameter, or is LMinsSecs when the parameter is absent or of another type. Nothing gives
''' Nothing, and any other value is shown with its ToString. Converting back parses the string with
''' TimeSpan.Parse, and a parse failure is rethrown to the binding.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(TimeSpan), GetType(String))> Public NotInheritable Class TimeSpanConverter : Implements Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If value Is Nothing Then
            Return Nothing
        End If

        If TypeOf (value) Is TimeSpan Then
            Dim rawSpan As TimeSpan = CType(value, TimeSpan)
            Dim trim As TrimTimeParts = TrimTimeParts.LMinsSecs
            If TypeOf parameter Is TrimTimeParts Then
                trim = CType(parameter, TrimTimeParts)
            End If
            Return ModGeneral.TrimmedTime(rawSpan, trim)
        Else
            Return value.ToString()
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Try
            Return System.TimeSpan.Parse(CType(value, String))
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
