' Subtracts each later TimeSpan in a multi-binding from the first by ticks and ignores later
' values of other types. A TimeSpan parameter is passed with the result to ModGeneral.Max. One-way
' only.
Imports System.Windows

Friend Class TimeSpanSubtractionValueConverter : Implements Windows.Data.IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        ' Two or more values with a TimeSpan first are required; otherwise the target gets
        ' UnsetValue.
        If values.Count < 2 Then Return DependencyProperty.UnsetValue

        If Not TypeOf values(0) Is TimeSpan Then Return DependencyProperty.UnsetValue

        Dim val As Int64 = CType(values(0), TimeSpan).Ticks

        For i As Integer = 1 To values.Count - 1 Step 1
            If TypeOf values(i) Is TimeSpan Then
                val -= CType(values(i), TimeSpan).Ticks
            End If
        Next
        ' For example, 5:00 minus 3:00 minus 0:30 gives 1:30; the difference can be negative
        ' before the parameter step.
        Dim sum As TimeSpan = TimeSpan.FromTicks(val)
        If TypeOf parameter Is TimeSpan Then
            Dim minSpanGiven As TimeSpan = CType(parameter, TimeSpan)
            sum = ModGeneral.Max(sum, minSpanGiven)
        End If
        Return sum

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function
    
End Class
