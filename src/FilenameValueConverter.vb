' Shows a path string as its bare file name, without folder or extension; one-way only.
Imports System.Windows
Imports System.Windows.Data

Public Class FilenameValueConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        If TypeOf value Is String Then
            ' For example, "C:\Music\song.mp3" becomes "song".
            Return System.IO.Path.GetFileNameWithoutExtension(CType(value, String))
        End If
        ' Non-string values, including Nothing, give UnsetValue, so the binding uses its fallback
        ' value.
        Return DependencyProperty.UnsetValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return DependencyProperty.UnsetValue
    End Function
End Class
