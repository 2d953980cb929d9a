' Main window of a remote-control client. It keeps an observable list of remote connections, built
' from saved settings or from a /Connect command-line override, and exposes Prism commands that
' the markup binds to connect, disconnect, open settings, check for updates and exit.
' LoadConnectionsAsync fills the list, and StartConnectionsAsync and DoDisconnectAsync open and
' close every entry. The connect and disconnect commands judge availability from the first entry's
' state alone. Accepting new settings closes the connections, rebuilds them and restarts them if
' they were connected, in that order. Closing asks for confirmation, saves the window state,
' disconnects and shuts the application down.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.Win32
Imports GaldeLio.Common6.WPF
Imports GaldeLio.MyriadPlayoutRemote6.Connection
Imports GaldeLio.MyriadCore6.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore6

Imports Prism.Commands

Imports Telerik.Windows.Controls

Imports Window = System.Windows.Window


Public Class MainWindow
	Implements System.ComponentModel.INotifyPropertyChanged

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Raises PropertyChanged so bindings refresh. Only called by members outside this class, since
	''' nothing here raises it.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
	End Sub


	''' <summary>
	''' Exposes the application-wide settings object so the window's markup can bind to it directly.
	''' </summary>
	Public ReadOnly Property PlayoutRemoteSettings As PlayoutRemoteSettings
		Get
			Return My.Application.Settings
		End Get
	End Property

	''' <summary>
	''' Application Usage Metrics Tracking
	''' </summary>
	Private ReadOnly WindowMetrics As New GaldeLio.Common6.Metrics.WindowWatcher(Me)

	''' <summary>
	''' The background hook runs here rather than in Loaded because WPF only has a native window
	''' handle once the source is initialised, and it is applied only under the dark Telerik theme.
	''' </summary>
	Protected Overrides Sub OnSourceInitialized(e As EventArgs)
		If TelerikMethods.Current.IsDarkTheme Then
			BackgroundColourManager.HookWindowForBackground(Me)
		End If
	End Sub

	''' <summary>
	''' Restores the window state saved by the Closing handler and shows the version history only
	''' when it is new, since False lets the registry and saved date decide.
	''' </summary>
	Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		___BRDebug.EnterMethod2(DebugMode.Default)

		HelperWpf.SetFrameworkElementCulture(Me)

		Me.WindowState = My.Settings.MainWindowState

		DisplayVersionHistoryInformation(False)

		___BRDebug.ExitMethod2(DebugMode.Default)
	End Sub

	''' <summary>
	''' The prompt is skipped when the application is already exiting, so the window state is then
	''' not saved. Answering No cancels the close; answering Yes stores the state for the next
	''' Loaded.
	''' </summary>
	Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		If Not My.Application.ExitInProgress Then
			If HelperWpf.TopMostMessageBox.Show(String.Format(My.Resources.GeneralResources.CloseApplicationPromptText, My.Application.Info.ProductName), ___BRGeneral.GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
				e.Cancel = True
				Return
			Else
				My.Settings.MainWindowState = Me.WindowState
			End If
		End If
	End Sub

	''' <summary>
	''' DoDisconnectAsync is an Async Sub, so it runs only up to its first await before the
	''' application shutdown calls that follow.
	''' </summary>
	Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
		DoDisconnectAsync()

		My.Application.ShutdownApplication()

		System.Windows.Application.Current.Shutdown()
	End Sub

	''' <summary>
	''' Holds every connection the window shows, in order. Loading clears and refills it, and the
	''' first entry drives the connect and disconnect command states.
	''' </summary>
	Private _ClientConnections As New ObservableCollection(Of RemoteConnectionBase)
	''' <summary>
	''' Set once from the /Connect argument and never cleared, so every later reload, such as after
	''' a settings change, builds the single override connection again instead of the saved list.
	''' </summary>
	Private _ConnectionAddressOverride As String

	Public ReadOnly Property ClientConnections As ObservableCollection(Of RemoteConnectionBase)
		Get
			Return _ClientConnections
		End Get
	End Property

	Private _ConnectCommand As DelegateCommand = New DelegateCommand(AddressOf StartConnectionsByUser, AddressOf CanConnect)
	Public ReadOnly Property ConnectCommand As DelegateCommand
		Get
			Return _ConnectCommand
		End Get
	End Property

	''' <summary>
	''' Connecting is allowed only when the first connection is fully Disconnected. An empty list
	''' disables both this command and disconnect.
	''' </summary>
	Private Function CanConnect() As Boolean
		If (Me.ClientConnections.Count > 0) Then
			Return (Me.ClientConnections.First.ConnectionState = ConnectionStateEnum.Disconnected)
		Else
			Return False
		End If
	End Function

	Private _DisconnectCommand As DelegateCommand = New DelegateCommand(AddressOf DoDisconnectAsync, AddressOf CanDisconnect)
	Public ReadOnly Property DisconnectCommand As DelegateCommand
		Get
			Return _DisconnectCommand
		End Get
	End Property

	''' <summary>
	''' Any state other than Disconnected, including one still connecting, enables disconnect.
	''' </summary>
	Private Function CanDisconnect() As Boolean
		If (Me.ClientConnections.Count > 0) Then
			Return (Me.ClientConnections.First.ConnectionState <> ConnectionStateEnum.Disconnected)
		Else
			Return False
		End If
	End Function

	Private _ExitCommand As DelegateCommand = New DelegateCommand(AddressOf ExitApplication)
	Public ReadOnly Property ExitCommand As DelegateCommand
		Get
			Return _ExitCommand
		End Get
	End Property

	''' <summary>
	''' Routes exit through Close so the same confirmation prompt and shutdown path as the title-bar
	''' close apply.
	''' </summary>
	Private Sub ExitApplication()
		Me.Close()
	End Sub

	Private _ApplicationSettingsCommand As DelegateCommand = New DelegateCommand(AddressOf ExecuteApplicationSettings)
	Public ReadOnly Property ApplicationSettingsCommand As DelegateCommand
		Get
			Return _ApplicationSettingsCommand
		End Get
	End Property

	Private Sub VersionHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles VersionHistoryMenuItem.Click
		DisplayVersionHistoryInformation(True)
	End Sub

	''' <summary>
	''' With forceDisplay False, the registry value (defaulting to 1) decides. Off never shows the
	''' history, SystemDefault always shows it, and On shows it only when the file is newer than the
	''' date saved. For example, a saved time of 10:00:00 and a file written at 10:00:01 is not
	''' later than 10:00:02, so nothing opens. Any failure, including the registry read, is ignored.
	''' </summary>
	Private Sub DisplayVersionHistoryInformation(forceDisplay As Boolean)
		Dim versionInformationFilespec = My.Application.Info.DirectoryPath & "\Docs\MyriadPlayoutRemote6VersionHistory.html"
		Try
			Dim currentVersionInformationDate = System.IO.File.GetLastWriteTimeUtc(versionInformationFilespec)
			'	Ensure a two second difference is used to account for differences in file system resolution (may only be accurate to +/- 1 or 2 seconds depending on file system).

			If (forceDisplay = False) Then
				Select Case GaldeLio.Common6.BRRegistry.ReadDWord(GaldeLio.Common6.BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedSettings.SharedHkcuRegistryKeyBase, "ShowVersionHistoryOnStartup", 1)
					Case GaldeLio.Common6.BRRegistry.RegistryOnOffDefaultEnum.Off
						forceDisplay = False

					Case GaldeLio.Common6.BRRegistry.RegistryOnOffDefaultEnum.On
						Dim lastDisplayedVersionInformationDate = Date.SpecifyKind(My.Settings.LastVersionInformationDateUtc, DateTimeKind.Utc)
						If (currentVersionInformationDate > lastDisplayedVersionInformationDate.AddSeconds(2)) Then
							forceDisplay = True
						End If

					Case GaldeLio.Common6.BRRegistry.RegistryOnOffDefaultEnum.SystemDefault
						forceDisplay = True

					Case Else
						'	Should never happen

				End Select
			End If

			If (forceDisplay = True) Then
				Try
					' Opens the HTML file with its associated program. If the launch fails, the
					' date is still saved below, so the history is not offered again at the next
					' start.
					System.Diagnostics.Process.Start(versionInformationFilespec)
				Catch ex As Exception
					'	Just don't launch an browser to display the information
				End Try
				My.Settings.LastVersionInformationDateUtc = currentVersionInformationDate
				My.Settings.Save()
			End If
		Catch

		End Try
	End Sub


	''' <summary>
	''' Each connection's view is made by the items template, where the markup compiler can't hook an
	''' event of this project's own control, so its OpenInNewWindow is hooked up here once its host
	''' loads; loading again does not hook it twice.
	''' </summary>
	Private Sub ConnectionViewHost_Loaded(sender As Object, e As RoutedEventArgs)
		' The sender is expected to be a Border whose Child is a ConnectionView. Any other shape
		' throws an invalid cast here.
		Dim hostedView = DirectCast(DirectCast(sender, Border).Child, ConnectionView)
		RemoveHandler hostedView.OpenInNewWindow, AddressOf ConnectionControl_OnOpenInNewWindow
		AddHandler hostedView.OpenInNewWindow, AddressOf ConnectionControl_OnOpenInNewWindow
	End Sub

	''' <summary>
	''' The new window is given the same connection object rather than a new one, so both views show
	''' and control one live connection. Being owned by this window, it closes along with it.
	''' </summary>
	Private Sub ConnectionControl_OnOpenInNewWindow(sender As Object, e As RoutedEventArgs)
		Dim originalConnectionView = TryCast(sender, ConnectionView)

		If (originalConnectionView IsNot Nothing) Then
			Dim sourceConnection = originalConnectionView.RemoteConnection
			Dim newConnectionWindow = New ConnectionWindow With {
					.RemoteConnection = sourceConnection,
					.Owner = Me
				}

			HelperWpf.CenterOverElement(newConnectionWindow, Me)

			newConnectionWindow.Show()
		End If
	End Sub

	''' <summary>
	''' Existing connections are closed and removed first so that reloading never leaves a stale
	''' connection open. An unsupported mode in single-connection mode returns early, which leaves
	''' the list empty.
	''' </summary>
	Friend Async Function LoadConnectionsAsync() As Task
		If Me.ClientConnections.Count > 0 Then
			Await Me.CloseConnectionsAsync()
			Me.ClientConnections.Clear()
		End If

		If (System.Environment.CommandLine.IndexOf("/Connect", StringComparison.InvariantCultureIgnoreCase) >= 0) Then
			' The text after "/Connect=" up to the next space is taken as the address. An empty
			' result leaves any earlier override in place.
			Dim tempAddress = ModGeneral.GetStringSection2(System.Environment.CommandLine, "/Connect", "=", False, " ", True)
			If (tempAddress > "") Then
				_ConnectionAddressOverride = tempAddress
			End If
		End If

		Dim newConnections As New List(Of RemoteConnectionBase)
		If _ConnectionAddressOverride IsNot Nothing Then
			Dim newConnection As New Settings(_ConnectionAddressOverride)

			Dim connectModeData As String = ModGeneral.GetStringSection2(System.Environment.CommandLine, "/Mode", "=", False, " ", True)
			If connectModeData > "" Then
				' The mode property is passed by reference, so a name that parses replaces the
				' mode held by the new Settings object.
				[Enum].TryParse(Of Settings.MyriadPlayoutModeEnum)(connectModeData, newConnection.MyriadPlayoutMode)
			End If

			'	Connection string formats:
			'	PlayoutRemote6.exe /Connect=COMMS@DBSERVER,60072,DB1:Full@localhost /Mode=Playout6
			'	PlayoutRemote6.exe /Connect=COMMS@DBSERVER,60072,DB1:Full@localhost			- /Mode=Playout6 is assumed
			'	PlayoutRemote6.exe /Connect=COMMS,BRPA,BRMasterRemote@DBSERVER,60072,DB1:Full@localhost

			'	Large connection strings are specified as:
			'	PlayoutRemote6.exe /Connect=COMMS,0,1,2,p1=0,1,2,3,p2=0,1,2,3,p3=COMMS@DBSERVER,60072,DB1:Full@localhost

			newConnections.Add(New Playout6Connection(newConnection))

			' Forces single-connection mode so that the rest of the application treats the
			' override as the only connection.
			My.Application.Settings.SingleConnectionMode = True

		Else
			With My.Application.Settings
				'	Check that only one unique database connection has been created
				If (.SingleConnectionMode) Then
					' A single saved connection is used without asking. With several, the user
					' picks one, and a cancelled or out-of-range choice adds nothing.
					If (.Connections.Count = 1) Then
						Select Case .Connections.Item(0).MyriadPlayoutMode
							Case Settings.MyriadPlayoutModeEnum.Playout4
								MessageBox.Show(My.Resources.RemoteResources.ConnectionsToMyriadPlayoutV4NotSupportedErrorText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
								Return
							Case Settings.MyriadPlayoutModeEnum.NetworkSE
								MessageBox.Show(My.Resources.RemoteResources.ConnectionsToMyriadNetworkSEeNotSupportedErrorText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
								Return
							Case Else
								newConnections.Add(New Playout6Connection(.Connections.Item(0)))
						End Select
					Else
						Dim selectionIndex = SelectConnectionWindow.Show(Me, .Connections, Nothing)
						If (selectionIndex >= 0) AndAlso ModGeneral.IsInRange(selectionIndex, 0, .Connections.Count - 1) Then
							Select Case .Connections.Item(selectionIndex).MyriadPlayoutMode
								Case Settings.MyriadPlayoutModeEnum.Playout4
									MessageBox.Show(My.Resources.RemoteResources.ConnectionsToMyriadPlayoutV4NotSupportedErrorText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
									Return
								Case Settings.MyriadPlayoutModeEnum.NetworkSE
									MessageBox.Show(My.Resources.RemoteResources.ConnectionsToMyriadNetworkSEeNotSupportedErrorText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
									Return
								Case Else
									newConnections.Add(New Playout6Connection(.Connections.Item(selectionIndex)))
							End Select
						End If
					End If
				Else
					' In multi-connection mode, unsupported modes are reported one by one and
					' skipped, and a connection that fails to be created is silently left out, so
					' the rest still load.
					For Each thisConnection In .Connections
						Try
							Select Case thisConnection.MyriadPlayoutMode
								Case Settings.MyriadPlayoutModeEnum.Playout4
									MessageBox.Show(My.Resources.RemoteResources.ConnectionsToMyriadPlayoutV4NotSupportedErrorText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
								Case Settings.MyriadPlayoutModeEnum.NetworkSE
									MessageBox.Show(My.Resources.RemoteResources.ConnectionsToMyriadNetworkSEeNotSupportedErrorText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
								Case Else
									newConnections.Add(New Playout6Connection(thisConnection))
							End Select
						Catch
						End Try
					Next
				End If
			End With
		End If

		' Added in one step only after every entry is built, so the bound list never shows a
		' half-built set.
		Me.ClientConnections.AddRange(newConnections)
	End Function

	Private Async Function CloseConnectionsAsync() As Task
		' Iterates over a copy and awaits only connections that are not already Disconnected, so
		' closing an idle list does nothing.
		For Each thisClient In Me.ClientConnections.ToList
			If thisClient.ConnectionState <> ConnectionStateEnum.Disconnected Then
				Await thisClient.DoCloseConnectionWorkAsync
			End If
		Next
	End Function

	Private Async Sub StartConnectionsByUser()
		Await StartConnectionsAsync()
	End Sub

	''' <summary>
	''' Any open connections are closed before each is started again. The start calls are not
	''' awaited, so they overlap, each begun about 100ms after the previous one; three connections
	''' start at roughly 0, 100 and 200ms. silentMode is passed to each start call unchanged.
	''' </summary>
	Friend Async Function StartConnectionsAsync(Optional silentMode As Boolean = False) As Task
		If Me.ClientConnections.Count > 0 Then
			Await Me.CloseConnectionsAsync
		End If

		For Each ThisClientConnection In Me.ClientConnections
			ThisClientConnection.StartConnectionAsync(silentMode)

			'	Force a 100ms delay between starting connections to prevent the internal validation protections from Framework BR-BIM connections,
			'	which are inherent to reduce potential errors and incorrect configurations by the end users.
			Await Task.Delay(100)
		Next
	End Function

	Private Async Sub DoDisconnectAsync()
		' Iterates over a copy, as a settings reload can replace the list while a close is awaited.
		For Each ThisClientConnection In Me.ClientConnections.ToList
			Await ThisClientConnection.DoCloseConnectionWorkAsync
		Next
	End Sub

	Private Async Sub ExecuteApplicationSettings()
		Dim SettingsForm As New PlayoutRemoteSettingsWindow With {
			.Owner = Me
			}

		' The profile is reloaded before rebuilding so that the new connections use the saved
		' settings. wasConnected is read from the first connection before closing, because closing
		' would make it Disconnected and the restart below would never happen.
		If SettingsForm.ShowDialog = True Then
			My.Application.Settings.LoadProfile(My.Application.Settings.ProfileName, False)

			Dim wasConnected As Boolean = False

			If (Me.ClientConnections.Count > 0) Then
				wasConnected = (Me.ClientConnections.FirstOrDefault.ConnectionState <> ConnectionStateEnum.Disconnected)
			End If

			Await Me.CloseConnectionsAsync

			Await Me.LoadConnectionsAsync

			If wasConnected Then
				Await Me.StartConnectionsAsync()
			End If
		End If

	End Sub

	Private _CheckForUpdatesCommand As New DelegateCommand(AddressOf CheckForUpdatesAsync)
	Public ReadOnly Property CheckForUpdatesCommand As DelegateCommand
		Get
			Return _CheckForUpdatesCommand
		End Get
	End Property

	''' <summary>
	''' Records the request in usage metrics before handing the check to the application's update
	''' handler.
	''' </summary>
	Private Async Sub CheckForUpdatesAsync()
		Me.WindowMetrics.TrackEvent("CheckForUpdates")
		Await My.Application.SparkleHandler.CheckForUpdatesAtUserRequest(False)
	End Sub


End Class
