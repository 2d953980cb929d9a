''' <summary>
''' Edits the current profile's settings, read afresh from its file. Only OK saves them; Cancel
''' leaves the file as it was.
''' </summary>
Public Class PlayoutRemoteSettingsWindow

    Public ReadOnly Property RemoteSettings As New PlayoutRemoteSettings

    Public Sub New()
        InitializeComponent()

        RemoteSettings.LoadProfile(My.Application.Settings.ProfileName, False)
        ConnectionsListView.ItemsSource = RemoteSettings.Connections
    End Sub

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        Dim newSettings As New Connection.Settings
        If EditConnection(newSettings) Then
            RemoteSettings.Connections.Add(newSettings)
            ConnectionsListView.Items.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The dialog works on a copy, so a cancelled edit leaves the connection untouched.
    ''' </summary>
    Private Sub EditButton_Click(sender As Object, e As RoutedEventArgs) Handles EditButton.Click
        Dim selectedSettings = TryCast(ConnectionsListView.SelectedItem, Connection.Settings)
        If selectedSettings Is Nothing Then Return

        Dim editedSettings As New Connection.Settings(selectedSettings)
        If EditConnection(editedSettings) Then
            selectedSettings.CopySettingsFrom(editedSettings)
            ConnectionsListView.Items.Refresh()
        End If
    End Sub

    Private Sub RemoveButton_Click(sender As Object, e As RoutedEventArgs) Handles RemoveButton.Click
        Dim selectedSettings = TryCast(ConnectionsListView.SelectedItem, Connection.Settings)
        If selectedSettings Is Nothing Then Return

        RemoteSettings.Connections.Remove(selectedSettings)
        ConnectionsListView.Items.Refresh()
    End Sub

    Private Function EditConnection(settings As Connection.Settings) As Boolean
        Dim settingsWindow As New Connection.SettingsWindow With {
            .Owner = Me,
            .ConnectionSettings = settings
        }
        Return settingsWindow.ShowDialog() = True
    End Function

    ''' <summary>
    ''' A profile that fails to save has already been reported, and the window stays open.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        If RemoteSettings.SaveProfile() Then DialogResult = True
    End Sub

End Class
