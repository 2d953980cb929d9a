''' <summary>
''' Picks one of several connections, for single-connection mode.
''' </summary>
Public Class SelectConnectionWindow

    ''' <summary>
    ''' Gives the index of the chosen connection, or -1 when the choice is cancelled. The given
    ''' connection, or else the first, starts selected.
    ''' </summary>
    Public Overloads Shared Function Show(owner As Window, connections As List(Of Connection.Settings), selectedConnection As Connection.Settings) As Integer
        Dim win As New SelectConnectionWindow With {
            .Owner = owner
        }
        win.ConnectionsListView.ItemsSource = connections
        win.ConnectionsListView.SelectedItem = If(selectedConnection, connections.FirstOrDefault())

        If win.ShowDialog() = True Then Return win.ConnectionsListView.SelectedIndex
        Return -1
    End Function

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If ConnectionsListView.SelectedIndex >= 0 Then DialogResult = True
    End Sub

End Class
