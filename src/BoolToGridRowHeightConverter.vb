' Turns a Boolean binding value into a row height: true gives the row one star share of the
' remaining grid space, and false collapses it to zero pixels.
Imports System.Windows

<System.Windows.Data.ValueConversion(GetType(Boolean), GetType(GridLength))>
Public Class BoolToGridRowHeightConverter : Implements Windows.Data.IValueConverter
    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        ' CBool maps Nothing to False, so a null source also collapses the row.
        If CBool(value) = True Then
            Return New GridLength(1, GridUnitType.Star)
        Else
            Return New GridLength(0)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
