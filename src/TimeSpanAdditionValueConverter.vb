' Sums the TimeSpan values of a multi-binding by adding their ticks; after the first value, any
' value that is not a TimeSpan is ignored.
Imports System.Windows

Friend Class TimeSpanAdditionValueConverter : Implements Windows.Data.IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        ' At least two values are needed and the first must be a TimeSpan; otherwise the target
        ' gets UnsetValue.
        If values.Count < 2 Then Return DependencyProperty.UnsetValue

        If Not TypeOf values(0) Is TimeSpan Then Return DependencyProperty.UnsetValue

        Dim val As Int64 = CType(values(0), TimeSpan).Ticks

        For i As Integer = 1 To values.Count - 1 Step 1
            If TypeOf values(i) Is TimeSpan Then
                val += CType(values(i), TimeSpan).Ticks
            End If
        Next
        ' For example, 1:00, "x", 0:30 gives 1:30.
        Return TimeSpan.FromTicks(val)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function

End Class
