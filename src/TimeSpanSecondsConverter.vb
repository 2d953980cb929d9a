''' <summary>
''' Converts a TimeSpan to its total seconds and passes any other value through CSng, which throws
''' if it cannot convert. Converting back turns a number or numeric string into a span through
''' Single, so "90" gives 1:30 at Single precision; failures are rethrown.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(TimeSpan), GetType(Single))> Public NotInheritable Class TimeSpanSecondsConverter : Implements Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If TypeOf (value) Is TimeSpan Then
            Dim secs As TimeSpan = CType(value, TimeSpan)
            Return secs.TotalSeconds
        Else
            Return CSng(value)
        End If


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Try
            Return TimeSpan.FromSeconds(CSng(value))
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
