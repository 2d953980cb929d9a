Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.UI

''' <summary>
''' Shows the playout log of the connection's server. The highlighted item is the one the Qae goes
''' to next.
''' </summary>
Public Class RemoteLogView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event HighlitItemChangedEvent(qaeLogItemViewModel As QaeLogItemViewModel)

    Public Property Qae As RemoteQae

    Private WithEvents _Connection As PlayoutManagerClient

    Public Property Connection As PlayoutManagerClient
        Get
            Return _Connection
        End Get
        Set(value As PlayoutManagerClient)
            ' Assigning the client already held does nothing; while no client is held, any
            ' assignment, even Nothing, is stored, announced and followed by a read.
            If _Connection Is Nothing OrElse Not _Connection.Equals(value) Then
                _Connection = value
                NotifyPropertyChanged("Connection")

                ' A property setter cannot await, so the read runs on after the setter returns.
                ReadUpdateDisplayAsync()
            End If
        End Set
    End Property

    Public ReadOnly Property VisibleItems As New ObservableCollection(Of QaeLogItemViewModel)

    ''' <summary>
    ''' Each time the client connects, the list is read again from the server.
    ''' </summary>
    Private Async Sub _Connection_ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _Connection.ConnectedEvent
        Await ReadUpdateDisplayAsync()
    End Sub

    Private Sub _Connection_DisconnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _Connection.DisconnectedEvent
        ' The disconnect may be reported off the UI thread, so the list is cleared through the
        ' dispatcher.
        DispatchService.Invoke(Sub() VisibleItems.Clear())
    End Sub

    Private Async Sub RefreshLogDisplayButton_Click(sender As Object, e As RoutedEventArgs) Handles RefreshLogDisplayButton.Click
        Await ReadUpdateDisplayAsync()
    End Sub

    ''' <summary>
    ''' Without a connected client the list is left as it is.
    ''' </summary>
    Private Async Function ReadUpdateDisplayAsync() As Task
        If _Connection Is Nothing OrElse Not _Connection.IsConnected Then Return

        Dim logResult As ObjectResult(Of List(Of LogItem))
        Try
            ' A failed read is reported, and the list keeps whatever it showed before.
            logResult = Await _Connection.ReadLogAsync()
        Catch ex As Exception
            ReportError("reading the log from the connection", ex, True)
            Return
        End Try

        ' Clearing and refilling in one dispatched call replaces the whole list on the UI thread
        ' in a single step.
        DispatchService.Invoke(Sub()
                                   VisibleItems.Clear()
                                   VisibleItems.AddRange(logResult.Result.Select(Function(i) New QaeLogItemViewModel(i)))
                               End Sub)
    End Function

    Private Sub LogItemsListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LogItemsListBox.SelectionChanged
        Dim item = TryCast(LogItemsListBox.SelectedItem, QaeLogItemViewModel)
        ' With no log item selected, LogReference becomes 0. Without a Qae, a selection only
        ' raises HighlitItemChangedEvent, passing Nothing when the selection is cleared.
        If Qae IsNot Nothing Then Qae.LogReference = If(item?.LogItem.Reference, 0)
        RaiseEvent HighlitItemChangedEvent(item)
    End Sub

End Class
