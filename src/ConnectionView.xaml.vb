' Hosts the panels of one remote playout connection: media players, smart info, favourites,
' dashboard, log view, clock and audio monitor. Setting the RemoteConnection dependency property
' runs SetPlayoutClient. That method builds display preferences from the connection settings and,
' for a Playout6Connection, hands its playout client, dashboard and favourites models to the child
' controls. The playout client sits in a WithEvents field, so its settings, connection-state and
' smart-info events reach handlers that update controls on the UI thread. The audio monitor view
' model is rebuilt when the connection's AudioMonitor changes, and the settings drop-down binds to
' the connection each time it opens.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.SmartInfo
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutRemote6.Connection
Imports GaldeLio.MyriadPlayoutRemote6.Connection.Settings
Imports GaldeLio.MyriadPlayoutRemote6.External_Dashboard

''' <summary>
''' Implements INotifyPropertyChanged alongside its dependency properties so the plain CLR property
''' AudioMonitorViewModel can raise change notifications for bindings.
''' </summary>
Public Class ConnectionView
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler _
  Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with this control as sender; the AudioMonitorViewModel setter calls
    ''' it after changing its backing field.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Remotes Connection & Server Connection"

#Region "Dependency Property"
    ''' <summary>
    ''' Registered with Nothing as default and a change callback, so every SetValue, whether from a
    ''' binding or from code, reaches SetPlayoutClient; WPF bindings bypass the CLR setter below, so
    ''' the logic has to live in the callback.
    ''' </summary>
    Public Shared ReadOnly RemoteConnectionProperty As DependencyProperty =
                             DependencyProperty.Register("RemoteConnection", GetType(RemoteConnectionBase),
                             GetType(ConnectionView), New PropertyMetadata(Nothing, AddressOf RemoteConnectionChangedCallback))

    Public Property RemoteConnection As RemoteConnectionBase
        Get
            Return DirectCast(GetValue(RemoteConnectionProperty), RemoteConnectionBase)
        End Get
        Set(ByVal value As RemoteConnectionBase)
            SetValue(RemoteConnectionProperty, value)
        End Set
    End Property

    Private Shared Sub RemoteConnectionChangedCallback(ByVal d As DependencyObject,
                                               ByVal e As DependencyPropertyChangedEventArgs)
        ' The property is registered on ConnectionView, so d is that control whenever the callback
        ' runs.
        Dim thisConnectionView As ConnectionView = DirectCast(d, ConnectionView)

        If thisConnectionView IsNot Nothing Then
            thisConnectionView.SetPlayoutClient(DirectCast(e.NewValue, RemoteConnectionBase))
        End If
    End Sub
#End Region

#Region "RemoteConnection - Event Raising Control"

    ''' <summary>
    ''' Because the field is declared WithEvents, assigning it detaches the PropertyChanged handler
    ''' from the previous connection and attaches it to the new one.
    ''' </summary>
    Private WithEvents _RemoteConnection As RemoteConnectionBase

    Private Sub SetPlayoutClient(value As RemoteConnectionBase)
        ' Setting the same connection again returns early, so child controls and the audio monitor
        ' are not rebuilt; when no connection is held yet, the method always runs, even if value
        ' is Nothing.
        If _RemoteConnection IsNot Nothing AndAlso _RemoteConnection.Equals(value) Then
            Return
        End If

        _RemoteConnection = value

        ' A fresh user with default Preferences is built on every call and shared by the media
        ' players and smart info controls; the waveform is always hidden.
        Dim currentUser As New MyriadUser
        currentUser.Preferences = New Preferences

        With currentUser.Preferences.Players
            .ShowWaveForm = False
            ' A cleared connection (Nothing) shows no volumes.
            .ShowCurrentVolumeMiniPlayers = If(RemoteConnection?.Settings.ShowMediaPlayerVolume, False)
            .ShowLargeCurrentVolumeMiniPlayers = If(RemoteConnection?.Settings.ShowLargeMediaPlayerVolume, False)
        End With
        MediaPlayersControl.CurrentUser = currentUser

        SmartInfoControl.TilePreferences = New SmartInfoTilePreferences
        SmartInfoControl.CurrentUser = currentUser
        ' Favourites tile preferences come from the connection and become Nothing when the
        ' connection is cleared.
        FavouritesControl.TilePreferences = RemoteConnection?.FavouritesTilePreferences

        ' Only a Playout6Connection supplies a playout client, dashboard view model and favourites
        ' model to the child controls.
        If TypeOf value Is Playout6Connection Then
            Dim thisPlayout6Connection As Playout6Connection = DirectCast(value, Playout6Connection)
            ' Assigning the WithEvents field moves the settings, connection-state and smart-info
            ' handlers of this class onto this connection's client.
            _PlayoutServiceConnection = thisPlayout6Connection?.PlayoutClientConnection

            With DashboardControl
                .ViewModel = thisPlayout6Connection?.DashboardViewModel
                .ShowPictures = False
                .StationId = 0
            End With

            With FavouritesControl
                .ViewModel = value?.RemoteFavouritesModel
                .StationId = 0
            End With

            ' Split stations feed the split log view; other stations feed the ordinary log view,
            ' which also receives the connection's RemoteQae.
            If value.Settings.IsSplitStation Then
                RemoteSplitLogViewControl.Connection = _PlayoutServiceConnection
            Else
                With RemoteLogViewControl
                    .Connection = _PlayoutServiceConnection
                    .Qae = value?.RemoteQae
                End With
            End If

            With SmartInfoControl
                ' These are the initial settings only; later changes arrive through the
                ' DatabaseSettingsChanged and StationSettingsChanged handlers.
                .DatabaseSettings = _PlayoutServiceConnection.MyriadDatabaseSettings
                .StationSettings = _PlayoutServiceConnection.MyriadStationSettings
            End With
        Else
            ' Any other connection, or none, unhooks the previous playout client's handlers.
            _PlayoutServiceConnection = Nothing
        End If

        ' The null-conditional check covers both a cleared connection and a connection without an
        ' audio monitor; in either case the setter clears the audio monitor view.
        If _RemoteConnection?.AudioMonitor IsNot Nothing Then
            AudioMonitorViewModel = New AudioMonitorViewModel(_RemoteConnection.AudioMonitor)
        Else
            AudioMonitorViewModel = Nothing
        End If
    End Sub

    Public Property InOwnWindow As Boolean
        Get
            Return CBool(GetValue(InOwnWindowProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(InOwnWindowProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Plain dependency property with default False and no change callback; no code in this class
    ''' reacts to it.
    ''' </summary>
    Public Shared ReadOnly InOwnWindowProperty As DependencyProperty =
                              DependencyProperty.Register("InOwnWindow",
                              GetType(Boolean), GetType(ConnectionView),
                              New PropertyMetadata(False))

    Private WithEvents _PlayoutServiceConnection As PlayoutManagerClient

    Private Sub _PlayoutServiceConnection_DatabaseSettingsChanged(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutServiceConnection.DatabaseSettingsChanged
        ' Updates are routed through DispatchService.Invoke so the smart info control is touched
        ' on the UI thread; a database settings change also refreshes the station settings.
        DispatchService.Invoke(Sub()
                                   SmartInfoControl.DatabaseSettings = sender?.MyriadDatabaseSettings
                                   SmartInfoControl.StationSettings = sender?.MyriadStationSettings
                               End Sub)
    End Sub

    Private Sub _PlayoutServiceConnection_StationSettingsChanged(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutServiceConnection.StationSettingsChanged
        DispatchService.Invoke(Sub() _
                                   SmartInfoControl.StationSettings = sender?.MyriadStationSettings)
    End Sub

    Private Sub _PlayoutServiceConnection_ConnectionStateChanged(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutServiceConnection.ConnectionStateChanged
        ' Command availability depends on the connection state, so the hosting window's CanExecute
        ' is re-queried on every change.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Window.GetWindow(Me))

        ' On disconnect the stale smart info item is cleared; the shutdown check stops a dispatch
        ' to a dispatcher that is closing during application exit.
        If Not sender.IsConnected AndAlso Not Dispatcher.HasShutdownStarted Then
            Dispatcher.Invoke(Sub() SmartInfoControl.SmartInfo = Nothing)
        End If
    End Sub
#End Region

#Region "Smart Info Events"
    Private Async Sub _PlayoutServiceConnection_SmartInformationInfo(ByVal sender As PlayoutManagerClient, ByVal info As SmartInfo.SmartInfoItem) Handles _PlayoutServiceConnection.SmartInformationReceived
        ' The handler awaits Dispatcher.InvokeAsync rather than calling Invoke, so the client's
        ' raising thread is not blocked; the True returned by the lambda is discarded.
        Await Dispatcher.InvokeAsync(Function()
                                         SmartInfoControl.SmartInfo = info
                                         Return True
                                     End Function)
    End Sub

    Private Async Sub _PlayoutServiceConnection_SmartInformationWeatherReceived(sender As PlayoutManagerClient, info As Weather.WeatherReport) Handles _PlayoutServiceConnection.SmartInformationWeatherReceived
        Await Dispatcher.InvokeAsync(Function()
                                         SmartInfoControl.SmartInfoWeatherReport = info
                                         Return True
                                     End Function)
    End Sub

    Private Async Sub _PlayoutServiceConnection_SmartInformationTrafficReceived(sender As PlayoutManagerClient,
                                                                          info As Traffic.TrafficReport) Handles _PlayoutServiceConnection.SmartInformationTrafficReceived
        Await Dispatcher.InvokeAsync(Function()
                                         SmartInfoControl.SmartInfoTrafficReport = info
                                         Return True
                                     End Function)
    End Sub

    Private Async Sub _PlayoutServiceConnection_SmartInformationCustomTab1Received(sender As PlayoutManagerClient, e As SmartInfoEngine.CustomTabReportUpdatedEventArgs) Handles _PlayoutServiceConnection.SmartInformationCustomTabReportReceived
        Await Dispatcher.InvokeAsync(Function()
                                         ' Only tab number 1 is displayed; a report for any other
                                         ' tab number matches no case and is dropped.
                                         Select Case e.TabNumber
                                             Case 1
                                                 SmartInfoControl.SmartInfoCustomTab1Report = e.CustomReport
                                         End Select
                                         Return True
                                     End Function)
    End Sub
#End Region

    Private Sub ConnectionView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnterMethod2()
        ' Sets the XAML language from the current thread culture so bound numbers and dates use
        ' the user's locale instead of the WPF default of en-US.
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ' The clock tile starts only once the control has loaded.
        ClockControl.StartTile()

        ExitMethod2()
    End Sub

    Public Event OpenInNewWindow(sender As Object, e As RoutedEventArgs)

#Region "Media Engine Audio Monitor"
    Private Sub OpenInNewWindowButton_Click(sender As Object, e As RoutedEventArgs) Handles OpenInNewWindowButton.Click
        ' Forwards the button's routed args to whoever handles OpenInNewWindow; the view itself
        ' creates no window.
        RaiseEvent OpenInNewWindow(Me, e)
    End Sub



    Private Sub _RemoteConnection_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _RemoteConnection.PropertyChanged
        ' Only AudioMonitor changes are acted on; other property changes on the connection are
        ' ignored.
        Select Case e.PropertyName
            Case NameOf(_RemoteConnection.AudioMonitor)
                ' InvokeAsync queues the work on the UI thread without waiting, and the connection
                ' is read again inside, so the update uses whatever monitor is current when the
                ' work runs; a new view model is made only when the monitor instance differs from
                ' the one already wrapped.
                DispatchService.InvokeAsync(Sub()
                                                If _RemoteConnection.AudioMonitor IsNot Nothing Then
                                                    If AudioMonitorViewModel Is Nothing OrElse AudioMonitorViewModel.AudioMonitor IsNot _RemoteConnection.AudioMonitor Then
                                                        AudioMonitorViewModel = New AudioMonitorViewModel(_RemoteConnection.AudioMonitor)
                                                    End If
                                                Else
                                                    AudioMonitorViewModel = Nothing
                                                End If
                                            End Sub)
        End Select
    End Sub

#Region "Log Highlight"
    Private Sub RemoteLogViewControl_HighlitItemChangedEvent(qaeLogItemViewModel As QaeLogItemViewModel) Handles RemoteLogViewControl.HighlitItemChangedEvent
        ' With no connection or no settings, the null-conditional chain yields Nothing, which
        ' matches neither case.
        Select Case RemoteConnection?.Settings?.MyriadPlayoutMode
            Case MyriadPlayoutModeEnum.MultiStation, MyriadPlayoutModeEnum.SingleStation

                If DirectCast(RemoteConnection, Playout6Connection).ShowSmartInfo Then
                End If
        End Select
    End Sub

#End Region
#End Region
#End Region

    Private _AudioMonitorViewModel As AudioMonitorViewModel

    Public Property AudioMonitorViewModel As AudioMonitorViewModel
        Get
            Return _AudioMonitorViewModel
        End Get
        Set(value As AudioMonitorViewModel)
            ' While the field is Nothing, the assignment always runs, even when value is also
            ' Nothing; otherwise Equals decides, so an equal view model leaves the audio monitor
            ' view and listeners untouched.
            If _AudioMonitorViewModel Is Nothing OrElse Not _AudioMonitorViewModel.Equals(value) Then
                _AudioMonitorViewModel = value
                ' Both the monitor and its view model are pushed to AudioMonitorView before
                ' listeners are notified.
                AudioMonitorView.AudioMonitor = _AudioMonitorViewModel?.AudioMonitor
                AudioMonitorView.ViewModel = _AudioMonitorViewModel
                NotifyPropertyChanged(NameOf(AudioMonitorViewModel))
            End If
        End Set
    End Property

#Region "Layout Editor"

    ''' <summary>
    ''' Runs on each opening of the drop-down, so its content binds to whichever connection is
    ''' current at that moment.
    ''' </summary>
    Private Sub SettingsButtonDropDownOpening(sender As Object, e As RoutedEventArgs)
        Dim btn As Telerik.Windows.Controls.RadDropDownButton = TryCast(sender, Telerik.Windows.Controls.RadDropDownButton)
        Dim ddb As FrameworkElement = TryCast(btn.DropDownContent, FrameworkElement)
        If ddb IsNot Nothing Then
            ddb.DataContext = RemoteConnection
        End If
    End Sub


#End Region

End Class
