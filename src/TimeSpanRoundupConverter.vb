''' <summary>
''' Passes a TimeSpan through ModGeneral.RoundUpToSecond and then formats it with
''' ModGeneral.TrimmedTime, using the TrimTimeParts value from the parameter or LMinsSecs by
''' default. Nothing gives Nothing, and other values use their ToString. Converting back is a plain
''' TimeSpan.Parse of the string with nothing to undo the rounding, and parse failures reach the
''' binding.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(TimeSpan), GetType(String))> Public NotInheritable Class TimeSpanRoundUpConverter : Implements Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If TypeOf (value) Is TimeSpan Then
            Dim rawSpan As TimeSpan = CType(value, TimeSpan)
            Dim trim As TrimTimeParts = TrimTimeParts.LMinsSecs
            If TypeOf parameter Is TrimTimeParts Then
                trim = CType(parameter, TrimTimeParts)
            End If
            Return ModGeneral.TrimmedTime(ModGeneral.RoundUpToSecond(rawSpan), trim)
        ElseIf value Is Nothing Then
            Return Nothing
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
