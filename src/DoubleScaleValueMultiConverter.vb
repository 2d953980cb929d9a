' Multiplies the first bound value by every later value that is numeric and returns a Double;
' later values that are not numeric are skipped rather than failing.
Imports System.Windows

Public Class DoubleScaleValueMultiConverter
    Implements Windows.Data.IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IMultiValueConverter.Convert
        If values.Count < 1 Then Return DependencyProperty.UnsetValue

        ' The first value alone decides success: if it is not numeric, the target gets UnsetValue.
        ' With {2, "x", 3} the result is 6, because "x" is skipped.
        If Not IsNumeric(values(0)) Then Return DependencyProperty.UnsetValue

        Dim val As Double = values(0)

        For i As Integer = 1 To values.Count - 1 Step 1
            If IsNumeric(values(i)) Then
                Dim tmp As Double = 0
                tmp = values(i)
                val *= tmp
            End If
        Next
        Return val
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements Windows.Data.IMultiValueConverter.ConvertBack
        ' This converter is not intended to be used to convert in reverse.
        Throw New NotImplementedException()
    End Function
End Class
