' Shows the split advert breaks read from a remote playout connection and keeps the bound list
' current. Assigning Connection starts a read, and connection, notification, station and
' refresh-button events all route through ReadUpdateDisplayAsync, which runs one read at a time
' through _DisplayTask. Each read stores the fetched breaks in _AdvertBreaks. SetLogViewItemsAsync
' then moves onto the dispatcher, where the breaks are wrapped in view models, matched to remote
' media players and copied into VisibleBreaks. Disconnection, rejection and loss of the active
' station clear _AdvertBreaks, so the next rebuild sets VisibleBreaks to Nothing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.Splits

Public Class RemoteSplitLogView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The dependency property defaults to CurrencyEnum.GBP until a binding or setter supplies
    ''' another value.
    ''' </summary>
    Public Shared ReadOnly CurrencySymbolProperty As DependencyProperty =
    DependencyProperty.Register("CurrencySymbol", GetType(CurrencyEnum), GetType(RemoteSplitLogView), New PropertyMetadata(CurrencyEnum.GBP))

    Protected Friend Overloads Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Shadows hides any inherited PropertyChanged, so bindings that listen through
    ''' INotifyPropertyChanged receive the event raised by NotifyPropertyChanged.
    ''' </summary>
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Gets or sets the symbol to use for currency representation
    ''' </summary>
    Public Property CurrencySymbol As CurrencyEnum
        Get
            Return GetValue(CurrencySymbolProperty)
        End Get
        Set(value As CurrencyEnum)
            If Not CurrencySymbol.Equals(value) Then
                SetValue(CurrencySymbolProperty, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents makes the Handles clauses follow whichever client is assigned, detaching them
    ''' from the previous one.
    ''' </summary>
    Private WithEvents _Connection As PlayoutManagerClient

    Public Property Connection As PlayoutManagerClient
        Get
            Return _Connection
        End Get
        Set(value As PlayoutManagerClient)
            ' When the current connection is Nothing the branch is always taken, so even assigning
            ' Nothing notifies and starts a read; ReadSplitBreakItemsAsync then exits at once.
            If _Connection Is Nothing OrElse Not _Connection.Equals(value) Then
                _Connection = value
                NotifyPropertyChanged("Connection")

                ' A property setter cannot await, so the read runs on without being awaited; its
                ' errors are reported inside ReadSplitBreakItemsAsync.
                ReadUpdateDisplayAsync()

                Call HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Command states are re-queried on every state change, but only NotConnected and Rejected
    ''' empty the display.
    ''' </summary>
    Private Sub _Connection_ConnectionStateChanged(sender As PlayoutManagerClient, e As RemoteClientConnectionBase.StateChangeEventArgs) Handles _Connection.ConnectionStateChanged
        Call HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        If e IsNot Nothing Then
            Select Case e.ConnectionState
                Case ConnectionStateEnum.NotConnected,
                     ConnectionStateEnum.Rejected

                    ClearLogDisplay()

            End Select
        End If
    End Sub

    Private Sub _Connection_DisconnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _Connection.DisconnectedEvent
        ClearLogDisplay()
    End Sub

    ''' <summary>
    ''' The breaks from the latest read; Nothing means nothing was read, the read returned no
    ''' result, or the display was cleared.
    ''' </summary>
    Private _AdvertBreaks As List(Of AdvertBreak)

    Private _VisibleBreaks As ObservableCollection(Of AdvertBreakViewModel)
    Public Property VisibleBreaks As ObservableCollection(Of AdvertBreakViewModel)
        Get
            Return _VisibleBreaks
        End Get
        Set(value As ObservableCollection(Of AdvertBreakViewModel))
            ' Equals on a collection compares references, so a notification is raised only when a
            ' different instance is assigned.
            If _VisibleBreaks Is Nothing OrElse Not _VisibleBreaks.Equals(value) Then
                _VisibleBreaks = value
                NotifyPropertyChanged("VisibleBreaks")
            End If
        End Set
    End Property

    Private Sub SetLogViewItemsInvoked()
        Const debugLevel As DebugMode = DebugMode.Function
        Const blockName As String = NameOf(SetLogViewItemsInvoked)
        EnterMethod2(debugLevel, "", blockName)

        ' With no breaks the bound collection is dropped entirely, and the next successful read
        ' then builds a fresh one.
        If _AdvertBreaks Is Nothing Then
            VisibleBreaks = Nothing
            ExitMethod2(debugLevel, "No Advert breaks")
            Exit Sub

        End If

        ' The existing collection is reused and refilled in place, so bound controls keep the same
        ' instance and only see item changes.
        Dim _visibleBreaks As ObservableCollection(Of AdvertBreakViewModel) = Me._VisibleBreaks
        If _visibleBreaks Is Nothing Then
            _visibleBreaks = New ObservableCollection(Of AdvertBreakViewModel)
        End If

        ' Colours come from the station settings and are Nothing when there is no connection or no
        ' settings.
        Dim advertBreakViews = (From b As AdvertBreak In _AdvertBreaks
                                Select New AdvertBreakViewModel(b, _Connection?.MyriadStationSettings?.SplitAdvertBackColor,
                                                                _Connection?.MyriadStationSettings?.SplitAdvertTextColor)).
                                    ToList

        ' Players are matched only on a positive LogReference: a break with ParentLogReference 42
        ' gets the player whose LogReference is 42, while a break with ParentLogReference 0 gets
        ' none.
        If _Connection?.MediaEngineRemote?.RemoteMediaPlayers?.Players?.Values IsNot Nothing Then
            For Each avb In advertBreakViews
                Dim player As MediaPlayerBase = (From p In _Connection?.MediaEngineRemote?.RemoteMediaPlayers?.Players?.Values
                                                 Where p.LogReference > 0 AndAlso p.LogReference = avb.AdvertBreak.ParentLogReference).
                                                Select(Function(p) p).FirstOrDefault()
                If player IsNot Nothing Then
                    avb.MediaPlayer = player

                End If
            Next

        End If

        'clear the visible breaks and update with the contents of the retrieved breaks
        _visibleBreaks.Clear()
        _visibleBreaks.AddRange(advertBreakViews)

        ' Only the first fill, or the first one after a clear, assigns the property and raises its
        ' change notification.
        If VisibleBreaks Is Nothing Then
            VisibleBreaks = _visibleBreaks

        End If

        ExitMethod2(debugLevel, "")
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' This makes bindings on the control format numbers, currency and dates in the current
        ' thread culture.
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

    End Sub

    ''' <summary>
    ''' After a reconnect the breaks are read again, because a disconnect cleared them.
    ''' </summary>
    Private Async Sub _Connection_ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _Connection.ConnectedEvent
        Await Me.ReadUpdateDisplayAsync

    End Sub

    Private Async Sub _Connection_SplitPlayerBreakNotificationReceived(sender As PlayoutManagerClient, e As SplitBreakNotificationEventArgs) Handles _Connection.SplitPlayerBreakNotificationReceived
        Const debugLevel As DebugMode = DebugMode.Event
        Const blockName As String = NameOf(_Connection_SplitPlayerBreakNotificationReceived)
        Try
            EnterMethod2(debugLevel, "", blockName)

            ' Exit Sub inside Try still runs Finally, so the exit is logged on this path too.
            If sender Is Nothing Then
                ' Finally writes the exit line.
                Append("No Sender", debugLevel, DebugIndent.None)
                Exit Sub

            End If

            'Report the player event
            Append($"Type: '{e.NotificationType}: Date: {e.BreakDateUtc}'", debugLevel, DebugIndent.None)

            Try
                Select Case e.NotificationType
                    ' Refresh reloads everything without looking up a view model; Exit Sub here
                    ' still passes through Finally.
                    Case ISplitManager.NotificationTypeEnum.Refresh
                        Await ReadUpdateDisplayAsync()
                        Exit Sub

                    Case Else
                        'find the view model that matches
                        If VisibleBreaks Is Nothing Then
                            Return

                        End If

                        ' Breaks are matched on ReferenceDateTimeUtc equal to the notified
                        ' BreakDateUtc; ToList takes a snapshot so a refill during a concurrent
                        ' reload cannot disturb the query.
                        Dim viewModel = (From v As AdvertBreakViewModel
                                         In VisibleBreaks.ToList
                                         Where v.AdvertBreak.ReferenceDateTimeUtc.Equals(e.BreakDateUtc)).
                                Select(Function(v) v).
                                FirstOrDefault

                        ' For an unknown break only AddItem triggers a full reload; playback and
                        ' remove notifications for it are ignored.
                        If viewModel Is Nothing Then
                            'either add or remove the item
                            If e.NotificationType = ISplitManager.NotificationTypeEnum.AddItem Then
                                'reload everything
                                Await ReadUpdateDisplayAsync()

                            End If

                            'if not found then just quit
                            Return

                        Else
                            Select Case e.NotificationType
                                Case ISplitManager.NotificationTypeEnum.AddItem,
                                     ISplitManager.NotificationTypeEnum.StartPlayback
                                    ' The player is matched on LogReference equal to the
                                    ' notification Reference; the reload that follows rebuilds
                                    ' every view model and reattaches players by
                                    ' ParentLogReference.
                                    viewModel.MediaPlayer = (From p As MediaPlayerBase In Connection?.MediaEngineRemote?.RemoteMediaPlayers?.Players.Values
                                                             Where p.LogReference.Equals(e.Reference)).Select(Function(p) p).FirstOrDefault

                                    Await ReadUpdateDisplayAsync()

                                Case ISplitManager.NotificationTypeEnum.EndPlayback,
                                     ISplitManager.NotificationTypeEnum.StopPlayback,
                                     ISplitManager.NotificationTypeEnum.RemoveItem
                                    viewModel.MediaPlayer = Nothing

                                    Await ReadUpdateDisplayAsync()

                            End Select

                        End If

                End Select

            Catch ex As Exception
                ReportError("handling a split break notification", ex, True)

            End Try

        Catch ex As Exception

        Finally
            ' Runs on every path, including the early exits and exceptions swallowed by the outer
            ' catch.
            ExitMethod2(debugLevel, "")
        End Try


    End Sub

    Private Async Function SetLogViewItemsAsync() As Task

        Try
            ' CheckAccess is true on the control's UI thread; otherwise the rebuild is queued on
            ' the dispatcher and awaited so callers resume after it finishes.
            If Me.Dispatcher.CheckAccess Then
                'we can run this in our current thread
                Call SetLogViewItemsInvoked()

            Else
                'await that action
                Await Me.Dispatcher.InvokeAsync(AddressOf SetLogViewItemsInvoked)

            End If

        Catch ex As Exception
            ReportError("setting the recieved break information into the Log View", ex, True)

        End Try
    End Function

    Private Async Sub RefreshLogDisplayButton_Click(sender As Object, e As RoutedEventArgs) Handles RefreshLogDisplayButton.Click
        Await Me.ReadUpdateDisplayAsync()

    End Sub

    Private _DisplayTask As Task

    ''' <summary>
    ''' Every refresh trigger comes through here, so reads never overlap and the last caller always
    ''' starts a read after all earlier ones have finished.
    ''' </summary>
    Private Async Function ReadUpdateDisplayAsync() As Task
        Const debugLevel As DebugMode = DebugMode.Event
        Const blockName As String = NameOf(ReadUpdateDisplayAsync)
        EnterMethod2(debugLevel, "", blockName)

        'check if there is a current task
        If _DisplayTask IsNot Nothing Then
            'if it is not complete we need to wait for it to complete as this is an async event
            ' Another waiter may have started a newer read meanwhile, so this waits until none runs.
            While Not _DisplayTask.IsCompleted
                Await _DisplayTask

            End While

        End If

        'read the split break items
        _DisplayTask = ReadSplitBreakItemsAsync()

        ' _DisplayTask stays assigned after completion, so the next caller's check sees a finished
        ' task and starts its read straight away.
        Await _DisplayTask

        'just quit, manually handled by the async code updating the display
        ExitMethod2(debugLevel, "")
    End Function

    ''' <summary>
    ''' Reads the breaks, then applies them to the view; a failed read clears the display instead of
    ''' keeping stale breaks.
    ''' </summary>
    Private Async Function ReadSplitBreakItemsAsync() As Task
        Const debugLevel As DebugMode = DebugMode.Function
        Const blockName As String = NameOf(ReadSplitBreakItemsAsync)
        EnterMethod2(debugLevel, "", blockName)

        If _Connection Is Nothing Then
            ExitMethod2(debugLevel, "No connection")
            Exit Function

        End If

        Try
            Dim breaksResult As ObjectResult(Of List(Of AdvertBreak))

            ' A null result leaves _AdvertBreaks as Nothing, which the rebuild turns into an empty
            ' display.
            breaksResult = Await _Connection.ReadCurrentSplitPlayerBreaksAsync

            Me._AdvertBreaks = breaksResult?.Result

        Catch ex As Exception
            ' ClearLogDisplay after the report ensures the view does not show breaks from before
            ' the failure.
            ReportError("reading split breaks from the connection", ex, True)

            'clear the log display
            ClearLogDisplay()

            ExitMethod2(debugLevel, "Failed")
            Exit Function

        End Try

        Try
            'here we have the split break list
            Await SetLogViewItemsAsync()

        Catch ex As Exception
            ReportError("setting the recieved break information into the Log View", ex, True)

        End Try

        ExitMethod2(debugLevel, "")

    End Function

    ''' <summary>
    ''' A Nothing station means none is active, so the display is cleared rather than reread.
    ''' </summary>
    Private Async Sub _Connection_ActiveStationChanged(sender As PlayoutManagerClient, station As StationInfo, previousStationInfo As StationInfo) Handles _Connection.ActiveStationChanged
        If station Is Nothing Then
            ClearLogDisplay()

        Else
            Await ReadUpdateDisplayAsync()

        End If

    End Sub

    ''' <summary>
    ''' The lambda is an Async Sub, so the caller cannot await the view update; _AdvertBreaks is set
    ''' to Nothing first so the rebuild sets VisibleBreaks to Nothing.
    ''' </summary>
    Private Sub ClearLogDisplay()
        Call DispatchService.Invoke(Async Sub()
                                        Me._AdvertBreaks = Nothing

                                        Await SetLogViewItemsAsync()

                                    End Sub)
    End Sub

End Class
