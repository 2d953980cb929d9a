' Two converters read an item container's position in its parent list. One gives the row number as
' text with an optional offset, and the other reports whether the container is the last item. Both
' expect the container itself as the bound value, not the data item.
Imports System.Windows
Imports System.Windows.Controls

Public Class ListViewIndexConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        ' CType throws if the value is not a ListViewItem.
        Dim item = CType(value, ListViewItem)
        Dim listView = TryCast(ItemsControl.ItemsControlFromItemContainer(item), ListView)
        If listView Is Nothing Then Return DependencyProperty.UnsetValue
        Dim offset As Integer = 0
        ' The parameter shifts the number, so "1" numbers rows from one; a numeric but non-integer
        ' string such as "1.5" fails TryParse, which sets the offset to 0.
        If Not parameter Is Nothing AndAlso IsNumeric(parameter) Then Integer.TryParse(parameter, offset)

        ' For the third row, index 2 plus offset 1 gives "3".
        Return (offset + listView.ItemContainerGenerator.IndexFromContainer(item)).ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class IsLastItemInContainerConverter : Implements Windows.Data.IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        Dim item = CType(value, DependencyObject)
        Dim itemsControl = Controls.ItemsControl.ItemsControlFromItemContainer(item)
        If itemsControl Is Nothing Then Return False
        Dim index = itemsControl.ItemContainerGenerator.IndexFromContainer(item)
        Return index = itemsControl.Items.Count - 1
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
