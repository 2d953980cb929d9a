' Returns True when every bound value equals the first, and two Nothing values count as equal.
Imports System.Windows

Public Class ObjectComparator
    Implements Windows.Data.IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IMultiValueConverter.Convert
        ' Fewer than two values give UnsetValue, not True.
        If values.Count <= 1 Then Return DependencyProperty.UnsetValue

        For i As Integer = 1 To values.Count - 1
            ' Pairs where both sides are Nothing are skipped. Otherwise a Nothing later value, or
            ' one whose Equals rejects the first, gives False, so {Nothing, 5} gives False.
            If Not values(0) Is Nothing Or Not values(i) Is Nothing Then
                If values(i) Is Nothing OrElse Not values(i).Equals(values(0)) Then
                    Return False
                End If
            End If
        Next
        Return True

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements Windows.Data.IMultiValueConverter.ConvertBack
        ' No value goes back to any of the sources.
        Return targetTypes.Select(Function(t) DependencyProperty.UnsetValue).ToArray()
    End Function
End Class
