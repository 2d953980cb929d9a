Imports System.Windows

''' <summary>
''' IValueConverter which reduces (or increases) the given value by an amount, interpreted according to a provided parameter.
''' </summary>
<System.Windows.Data.ValueConversion(GetType(Object), GetType(Double))> Public Class DoubleScaleValueConverter : Implements Windows.Data.IValueConverter

    ''' <summary>
    ''' A numeric parameter multiplies the value. A string "scale" multiplies, and "scale,min"
    ''' multiplies and then floors at min. For example, 40 with "0.5,30" gives 30, and with "0.5"
    ''' gives 20. With no parameter, the value is returned unchanged even if it is not a number.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert

        'If primary value is not a number, skip conversion
        If parameter Is Nothing Then
            Return value
        ElseIf Not IsNumeric(value) Then
            ' UnsetValue makes WPF use the binding's fallback or the property default.
            Return DependencyProperty.UnsetValue
        End If

        Dim val As Double = value

        If IsNumeric(parameter) AndAlso Not TypeOf parameter Is String Then

            ' Strings take the other branch, where they are parsed with InvariantCulture.
            Dim param As Double = parameter
            Return val * param

        Else

            Dim param As String = CType(parameter, String)
            If param.IndexOf(",", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                'Simple scale plus minimum; only accommodating one supported (no need to iterate through an array thus far)
                Dim parts() As String = param.Split(New Char() {","})
                ' Only the first two parts are read, so anything after a second comma is ignored.
                Dim scale As Double = Double.Parse(parts(0), System.Globalization.CultureInfo.InvariantCulture)
                Dim min As Double = Double.Parse(parts(1), System.Globalization.CultureInfo.InvariantCulture)
                Return Math.Max(min, (val * scale))
            End If

            Dim scl As Double = Double.Parse(param, System.Globalization.CultureInfo.InvariantCulture)
            Return val * scl

        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        ' This converter is not intended to be used to convert in reverse.
        Throw New NotImplementedException()
    End Function

End Class
