' Provides a dialog for editing a connection Settings object, validating it when OK is pressed and
' closing with a true DialogResult only when every check passes. The properties raise
' PropertyChanged so the XAML bindings refresh. The password box is not bound: it is filled from
' the settings whenever ConnectionSettings is assigned, and copied back only after validation
' succeeds. OK checks the address, then port use for each mode, then the caption override, then
' station selection, and shows a message and keeps the dialog open at the first failure.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutRemote6.My.Resources
Imports Telerik.Windows.Controls

Namespace Connection
Public Class SettingsWindow
	Implements INotifyPropertyChanged
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' RaiseEvent does nothing when there are no handlers, so no explicit subscriber check is
	''' needed here.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		' checking that property is not nothing (have subscribers)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Private _WindowWatcher As New WindowWatcher(Me)
	Private _AvailableStations As List(Of StationInfo)
	Public Property AvailableStations As List(Of StationInfo)
		Get
			Return _AvailableStations
		End Get
		Set
			' While the field is Nothing, any assignment is stored and notified, even Nothing.
			' Assigning the same list instance again raises nothing.
			If (_AvailableStations Is Nothing OrElse Not _AvailableStations.Equals(value)) Then
				_AvailableStations = value
				' Update bindings, no broadcast
				NotifyPropertyChanged("AvailableStations")
			End If
		End Set
	End Property
	Private _ConnectionSettings As Settings
	Public Property ConnectionSettings As Settings
		Get
			' The getter creates the settings on demand, so it never returns Nothing and the click
			' handlers can use it without a check.
			If _ConnectionSettings Is Nothing Then
				_ConnectionSettings = New Settings()
			End If
			Return _ConnectionSettings
		End Get
		Set
			' Assigning Nothing clears the field and leaves the password box as it was. The next
			' read then creates a fresh Settings.
			If (_ConnectionSettings Is Nothing OrElse Not _ConnectionSettings.Equals(value)) Then
				_ConnectionSettings = value

				If (_ConnectionSettings IsNot Nothing) Then
					' PasswordBox.Password is not a dependency property and cannot be bound, so it
					' is pushed in here by hand and read back at the end of OkButton_Click.
					PlayoutViaRESPasswordBox.Password = _ConnectionSettings.PasswordPlain
				End If
				' Update bindings, no broadcast
				NotifyPropertyChanged("ConnectionSettings")
			End If
		End Set
	End Property
	Private _SelectedStation As StationInfo
	Public Property SelectedStation As StationInfo
		Get
			Return _SelectedStation
		End Get
		Set
			If (_SelectedStation Is Nothing OrElse Not _SelectedStation.Equals(value)) Then
				_SelectedStation = value

				' Update bindings, no broadcast
				NotifyPropertyChanged("SelectedStation")
			End If
		End Set
	End Property
	Public Sub GetStations()
	End Sub
	Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
		' The background hook is applied only under the dark theme.
		If TelerikMethods.Current.IsDarkTheme Then
			BackgroundColourManager.HookWindowForBackground(Me)
		End If
	End Sub
	Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		HelperWpf.SetFrameworkElementCulture(Me)
	End Sub

	Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
		_WindowWatcher.UserClickedCancel()
	End Sub

	Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
		' The watcher is notified before validation, so it is called even when a check below
		' returns early and the dialog stays open.
		_WindowWatcher.UserClickedOk()
		Dim conn = ConnectionSettings
		If String.IsNullOrWhiteSpace(conn.ComputerAddress) Then
			MessageBox.Show(RemoteResources.MustEnterAValidAddressWithNoSpacesText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return
		End If
		'NB: Check for valid Host Address, even though we really want a Host Name!
		If conn.ComputerAddress.Contains(" ") Then
			MessageBox.Show(RemoteResources.MustEnterAValidAddressWithNoSpacesText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return
		End If
		' The four listed modes reject a port. For example, "host:1234" has its colon at index 4
		' and is refused. PlayoutViaRES skips this check, so it accepts a port.
		Select Case conn.MyriadPlayoutMode
			Case Settings.MyriadPlayoutModeEnum.SingleStationEngine, Settings.MyriadPlayoutModeEnum.MultiStation, Settings.MyriadPlayoutModeEnum.MultiStationEngine, Settings.MyriadPlayoutModeEnum.SingleStation
				If conn.ComputerAddress.IndexOf(":", StringComparison.CurrentCultureIgnoreCase) > 0 Then
					MessageBox.Show(RemoteResources.CannotSpecifyPortForConnectionsToMyriadPlayoutV5Text, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
			Case Settings.MyriadPlayoutModeEnum.PlayoutViaRES
		End Select
		If conn.UseCaptionOverride AndAlso String.IsNullOrWhiteSpace(conn.CaptionOverride) Then
			MessageBox.Show(RemoteResources.NotEnteredValidOverrideStationNameText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return
		End If
		Select Case conn.MyriadPlayoutMode
			Case Settings.MyriadPlayoutModeEnum.MultiStation
				' A negative id means no station was chosen.
				If conn.StationId < 0 Then
					MessageBox.Show(RemoteResources.MustSelectAStationToConnectToText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				Else
					'NB: Validate stuff
					If conn.IsSplitStation Then
						' Split stations have these four display options forced off, which
						' overwrites the user's choices before the settings are accepted.
						conn.ShowClock = False
						conn.AllowLogEditsInCompactMode = False
						conn.ShowDashboard = False
						conn.ShowSmartInfo = False
					End If
					'NB: Any extra validation can go here
				End If
			Case Settings.MyriadPlayoutModeEnum.PlayoutViaRES
				If conn.StationIdViaRes < 0 Then
					MessageBox.Show(RemoteResources.MustSelectAStationToConnectToText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				Else
					'NB: Validate stuff
					If conn.IsSplitStation Then
						conn.ShowClock = False
						conn.AllowLogEditsInCompactMode = False
						conn.ShowDashboard = False
						conn.ShowSmartInfo = False
					End If
					'NB: Any extra validation can go here
				End If
		End Select

		' The password is copied only after every check passes, so a failed OK leaves the stored
		' password unchanged.
		conn.PasswordPlain = PlayoutViaRESPasswordBox.Password
		conn = Nothing

		' Setting DialogResult closes a window that was opened with ShowDialog.
		DialogResult = True
	End Sub
	Private Sub EditVuSettingsButton_OnClick(sender As Object, e As RoutedEventArgs)
		Dim c = ConnectionSettings
		' The audio monitor settings go through XML. The editor's result replaces them with a new
		' instance, and when it returns Nothing the existing settings are kept.
		Dim ms As Xml.Linq.XElement = AudioMonitorMethods.ShowSettings(Me, c.AudioMonitorSettings.GetXml(False), True, False)
		If ms IsNot Nothing Then
			Dim sett As New AudioMonitorSettings
			sett.SetXml(ms)
			c.AudioMonitorSettings = sett
		End If
		c = Nothing
	End Sub

End Class
End Namespace
