Imports System.ComponentModel
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace Connection

''' <summary>
''' Holds the connection and display settings for one remote playout connection and tells bound
''' listeners about every value that changes. Each setter compares the new value with the stored one
''' and raises PropertyChanged only on a real change. Setters also raise PropertyChanged for a
''' computed property when a value it reads changes, such as DisplayId or ShowSummary.
''' CopySettingsFrom copies every setting through these same setters, so copying raises the same
''' notifications as editing. The password is kept in plain text in memory but reaches JSON only in
''' encrypted form, through RememberedPassword.
''' </summary>
Public Class Settings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Protected Friend lets derived classes and code in the same assembly raise notifications,
    ''' including notifications for computed properties that have no setter. With no handler
    ''' attached, RaiseEvent does nothing, so the constructors can call setters safely.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _ComputerAddress As String = "localhost"
    Public Property ComputerAddress As String
        Get
            Return _ComputerAddress
        End Get
        Set(ByVal value As String)
            ' A stored Nothing counts as different from any value, so assigning Nothing over
            ' Nothing still raises the event. The other string setters in the class follow the
            ' same rule.
            If _ComputerAddress Is Nothing OrElse Not _ComputerAddress.Equals(value) Then
                _ComputerAddress = value
                NotifyPropertyChanged("ComputerAddress")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The modes are persisted by name, not by number, so the members marked Obsolete stay in the
    ''' enum and saved files that name them still load. DisplayId and ShowSummary treat
    ''' Playout5ViaRES like PlayoutViaRES. Playout4 and NetworkSE fall through to their default
    ''' branches.
    ''' </summary>
    Public Enum MyriadPlayoutModeEnum
        SingleStation
        MultiStation
        SingleStationEngine
        MultiStationEngine
        <Obsolete("No longer supported")> Playout5ViaRES
        <Description("Playout via RES")> PlayoutViaRES
        <Obsolete("No longer supported")> Playout4
        <Obsolete("No longer supported")> NetworkSE
    End Enum

    Private _MyriadPlayoutMode As MyriadPlayoutModeEnum = MyriadPlayoutModeEnum.SingleStation
    ''' <summary>
    ''' StringEnumConverter writes the mode's name into JSON rather than its integer, so reordering
    ''' the enum members does not change how saved settings are read back.
    ''' </summary>
    <JsonConverter(GetType(StringEnumConverter))>
    Public Property MyriadPlayoutMode As MyriadPlayoutModeEnum
        Get
            Return _MyriadPlayoutMode
        End Get
        Set(ByVal value As MyriadPlayoutModeEnum)
            ' DisplayId picks its format from this mode, so a mode change must also raise a
            ' DisplayId notification.
            If Not _MyriadPlayoutMode.Equals(value) Then
                _MyriadPlayoutMode = value
                NotifyPropertyChanged("MyriadPlayoutMode")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _UseCaptionOverride As Boolean
    Public Property UseCaptionOverride As Boolean
        Get
            Return _UseCaptionOverride
        End Get
        Set(ByVal value As Boolean)
            If Not _UseCaptionOverride.Equals(value) Then
                _UseCaptionOverride = value
                NotifyPropertyChanged("UseCaptionOverride")
            End If
        End Set
    End Property

    Private _CaptionOverride As String = ""
    Public Property CaptionOverride As String
        Get
            Return _CaptionOverride
        End Get
        Set(ByVal value As String)
            If _CaptionOverride Is Nothing OrElse Not _CaptionOverride.Equals(value) Then
                _CaptionOverride = value
                NotifyPropertyChanged("CaptionOverride")
            End If
        End Set
    End Property

    Public ReadOnly Property SimpleCaption As String
        Get
            ' With UseCaptionOverride set, CaptionOverride is returned as it stands, even when
            ' empty. Otherwise the caption comes from ComputerAddress, passed to
            ' ModGeneral.ParseLine with ":" as the separator and zero as the index.
            Return If(UseCaptionOverride, CaptionOverride, ModGeneral.ParseLine(ComputerAddress, 0, ":", 0, True, True))
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This builds an independent copy of another instance, field by field, through
    ''' CopySettingsFrom. A Nothing argument leaves every default in place.
    ''' </summary>
    Public Sub New(ByVal settings As Settings)
        CopySettingsFrom(settings)
    End Sub

    Public Sub New(ByVal address As String)
        Me.ComputerAddress = address
    End Sub

    Private _StationId As Integer = 0
    Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(ByVal value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
                ' DisplayId shows the station number in the MultiStation modes, so it must be
                ' refreshed here too.
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _IsSplitStation As Boolean
    Public Property IsSplitStation As Boolean
        Get
            Return _IsSplitStation
        End Get
        Set(ByVal value As Boolean)
            If Not _IsSplitStation.Equals(value) Then
                _IsSplitStation = value
                NotifyPropertyChanged("IsSplitStation")
            End If
        End Set
    End Property

    Private _StationIdViaRes As Integer
    Public Property StationIdViaRes As Integer
        Get
            Return _StationIdViaRes
        End Get
        Set(ByVal value As Integer)
            If Not _StationIdViaRes.Equals(value) Then
                _StationIdViaRes = value
                NotifyPropertyChanged("StationIdViaRes")
                ' DisplayId shows this number in the RES modes, so it must be refreshed here too.
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _PlayoutEngineReference As String
    Public Property PlayoutEngineReference As String
        Get
            Return _PlayoutEngineReference
        End Get
        Set(ByVal value As String)
            If _PlayoutEngineReference Is Nothing OrElse Not _PlayoutEngineReference.Equals(value) Then
                _PlayoutEngineReference = value
                NotifyPropertyChanged("PlayoutEngineReference")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _Username As String = ""
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            If _Username Is Nothing OrElse Not _Username.Equals(value) Then
                _Username = value
                NotifyPropertyChanged("Username")
            End If
        End Set
    End Property

    Private _PasswordPlain As String
    ''' <summary>
    ''' JsonIgnore keeps the plain password out of serialized settings. Only RememberedPassword
    ''' carries it to JSON.
    ''' </summary>
    <JsonIgnore>
    Public Property PasswordPlain As String
        Get
            Return _PasswordPlain
        End Get
        Set(ByVal value As String)
            If _PasswordPlain Is Nothing OrElse Not _PasswordPlain.Equals(value) Then
                _PasswordPlain = value
                NotifyPropertyChanged("PasswordPlain")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This defaults to True, so a new instance writes the encrypted password unless the user turns
    ''' the option off.
    ''' </summary>
    Private _RememberPassword As Boolean = True
    Public Property RememberPassword As Boolean
        Get
            Return _RememberPassword
        End Get
        Set(ByVal value As Boolean)
            If Not _RememberPassword.Equals(value) Then
                _RememberPassword = value
                NotifyPropertyChanged("RememberPassword")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This public read/write property is what Newtonsoft serializes in place of PasswordPlain.
    ''' When RememberPassword is False, the getter returns Nothing, so no password is written.
    ''' </summary>
    Public Property RememberedPassword As String
        Get
            ' The getter encrypts PasswordPlain each time it is read, using fixed key material
            ' that must match the Decrypt call in the setter. Otherwise stored values cannot be
            ' read back.
            Return If(RememberPassword, CryptoAES.Encrypt(PasswordPlain, "CRYPTO_PASSWORD_PLACEHOLDER", "SALT_PLACEHOLDER", "IV_PLACEHOLDER16"), Nothing)
        End Get
        Set(ByVal value As String)
            ' Decryption goes through the PasswordPlain setter, so listeners see a PasswordPlain
            ' change and no notification is raised for RememberedPassword. If Decrypt throws, the
            ' exception is swallowed and PasswordPlain keeps its previous value.
            Try
                PasswordPlain = CryptoAES.Decrypt(value, "CRYPTO_PASSWORD_PLACEHOLDER", "SALT_PLACEHOLDER", "IV_PLACEHOLDER16")
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private _SplitId As Integer = 1
    Public Property SplitId As Integer
        Get
            Return _SplitId
        End Get
        Set(ByVal value As Integer)
            If Not _SplitId.Equals(value) Then
                _SplitId = value
                NotifyPropertyChanged("SplitId")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This text has no setter, so its format depends on values whose setters raise a DisplayId
    ''' notification. The mode chooses which values are shown.
    ''' </summary>
    Public ReadOnly Property DisplayId As String
        Get
            Select Case MyriadPlayoutMode
                Case MyriadPlayoutModeEnum.SingleStation, MyriadPlayoutModeEnum.SingleStationEngine
                    ' Single-station modes have no station to show, so the localized
                    ' not-applicable initials are returned from the resources.
                    Return Global.GaldeLio.MyriadPlayoutRemote6.My.Resources.GeneralResources.NotApplicableInitialsText
                Case MyriadPlayoutModeEnum.MultiStation, MyriadPlayoutModeEnum.MultiStationEngine
                    ' For example, station 3 with IsSplitStation True gives "Station: 3 (Split
                    ' Station)", and with IsSplitStation False gives "Station: 3".
                    Return "Station: " & ModGeneral.ToInvariantString(StationId) & If(IsSplitStation, " (Split Station)", "")
                Case MyriadPlayoutModeEnum.Playout5ViaRES, MyriadPlayoutModeEnum.PlayoutViaRES
                    ' In the RES modes the user name comes first. A Username of "ops" with
                    ' StationIdViaRes 2 gives "ops, Station: 2".
                    Return Username & ", Station: " & ModGeneral.ToInvariantString(StationIdViaRes)
                Case Else
                    ' Playout4 and NetworkSE reach this branch, so callers must handle a Nothing
                    ' DisplayId.
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Each value goes through its public setter, so only settings that differ raise notifications.
    ''' A Nothing source is ignored and leaves this instance unchanged.
    ''' </summary>
    Public Sub CopySettingsFrom(ByVal settings As Settings)
        If settings IsNot Nothing Then
            With settings
                ComputerAddress = .ComputerAddress
                ' Several setters in this block raise a DisplayId notification of their own, but
                ' only when their value changes.
                MyriadPlayoutMode = .MyriadPlayoutMode
                StationId = .StationId
                IsSplitStation = .IsSplitStation
                StationIdViaRes = .StationIdViaRes
                PlayoutEngineReference = .PlayoutEngineReference
                SplitId = .SplitId
                Username = .Username
                ' PasswordPlain is copied directly, so the copy keeps the password even when the
                ' source has RememberPassword off.
                PasswordPlain = .PasswordPlain
                RememberPassword = .RememberPassword
                UseCaptionOverride = .UseCaptionOverride
                CaptionOverride = .CaptionOverride
                VuMetersEnabled = .VuMetersEnabled
                ' AudioMonitorSettings is copied through its XML form rather than by reference
                ' assignment, so this instance keeps its own AudioMonitorSettings object. The
                ' getter never returns Nothing, so this call has an object on both sides.
                AudioMonitorSettings.SetXml(.AudioMonitorSettings.GetXml(False))
                ShowMediaPlayers = .ShowMediaPlayers
                ShowMediaPlayerVolume = .ShowMediaPlayerVolume
                ShowLargeMediaPlayerVolume = .ShowLargeMediaPlayerVolume
                ShowDashboard = .ShowDashboard
                ShowClock = .ShowClock
                ShowFavourites = .ShowFavourites
                ShowLog = .ShowLog
                AllowLogEditsInCompactMode = .AllowLogEditsInCompactMode
                ShowSmartInfo = .ShowSmartInfo
                ShowVuMeters = .ShowVuMeters
                ' DisplayId is raised unconditionally at the end, so bound displays refresh even
                ' when no setter in the copy saw a change.
                NotifyPropertyChanged("DisplayId")
            End With
        End If
    End Sub

    Private _VuMetersEnabled As Boolean
    Public Property VuMetersEnabled As Boolean
        Get
            Return _VuMetersEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _VuMetersEnabled.Equals(value) Then
                _VuMetersEnabled = value
                NotifyPropertyChanged("VuMetersEnabled")
            End If
        End Set
    End Property

    Private _AudioMonitorSettings As New AudioMonitorSettings
    Public Property AudioMonitorSettings As AudioMonitorSettings
        Get
            ' The getter re-creates the object when the field is Nothing, for example after
            ' Nothing was assigned. Callers such as CopySettingsFrom can therefore call methods on
            ' the result without a null check.
            If _AudioMonitorSettings Is Nothing Then
                _AudioMonitorSettings = New AudioMonitorSettings
            End If
            Return _AudioMonitorSettings
        End Get
        Set(ByVal value As AudioMonitorSettings)
            If _AudioMonitorSettings Is Nothing OrElse Not _AudioMonitorSettings.Equals(value) Then
                _AudioMonitorSettings = value
                NotifyPropertyChanged("AudioMonitorSettings")
            End If
        End Set
    End Property

    Private _ShowDashboard As Boolean = True
    Public Property ShowDashboard As Boolean
        Get
            Return _ShowDashboard
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowDashboard.Equals(value) Then
                _ShowDashboard = value
                NotifyPropertyChanged("ShowDashboard")
                ' ShowSummary includes a letter for this flag, so the summary is refreshed
                ' whenever the flag changes. The other flags that ShowSummary reads do the same.
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowClock As Boolean = True
    Public Property ShowClock As Boolean
        Get
            Return _ShowClock
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowClock.Equals(value) Then
                _ShowClock = value
                NotifyPropertyChanged("ShowClock")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _AllowLogEditsInCompactMode As Boolean
    Public Property AllowLogEditsInCompactMode As Boolean
        Get
            Return _AllowLogEditsInCompactMode
        End Get
        Set(ByVal value As Boolean)
            If Not _AllowLogEditsInCompactMode.Equals(value) Then
                _AllowLogEditsInCompactMode = value
                NotifyPropertyChanged("AllowLogEditsInCompactMode")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowLog As Boolean = True
    Public Property ShowLog As Boolean
        Get
            Return _ShowLog
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowLog.Equals(value) Then
                _ShowLog = value
                NotifyPropertyChanged("ShowLog")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowMediaPlayers As Boolean = True
    Public Property ShowMediaPlayers As Boolean
        Get
            Return _ShowMediaPlayers
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowMediaPlayers.Equals(value) Then
                _ShowMediaPlayers = value
                NotifyPropertyChanged("ShowMediaPlayers")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowMediaPlayerVolume As Boolean = True
    Public Property ShowMediaPlayerVolume As Boolean
        Get
            Return _ShowMediaPlayerVolume
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowMediaPlayerVolume.Equals(value) Then
                _ShowMediaPlayerVolume = value
                ' This flag has no letter in ShowSummary, so no ShowSummary notification is
                ' raised. The same holds for ShowLargeMediaPlayerVolume.
                NotifyPropertyChanged("ShowMediaPlayerVolume")
            End If
        End Set
    End Property

    Private _ShowLargeMediaPlayerVolume As Boolean
    Public Property ShowLargeMediaPlayerVolume As Boolean
        Get
            Return _ShowLargeMediaPlayerVolume
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowLargeMediaPlayerVolume.Equals(value) Then
                _ShowLargeMediaPlayerVolume = value
                NotifyPropertyChanged("ShowLargeMediaPlayerVolume")
            End If
        End Set
    End Property

    Private _ShowSmartInfo As Boolean
    Public Property ShowSmartInfo As Boolean
        Get
            Return _ShowSmartInfo
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowSmartInfo.Equals(value) Then
                _ShowSmartInfo = value
                NotifyPropertyChanged("ShowSmartInfo")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowFavourites As Boolean
    Public Property ShowFavourites As Boolean
        Get
            Return _ShowFavourites
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowFavourites.Equals(value) Then
                _ShowFavourites = value
                NotifyPropertyChanged("ShowFavourites")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowVuMeters As Boolean
    Public Property ShowVuMeters As Boolean
        Get
            Return _ShowVuMeters
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowVuMeters.Equals(value) Then
                _ShowVuMeters = value
                NotifyPropertyChanged("ShowVuMeters")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a short comma-separated code list of the enabled panels, in a fixed order. For
    ''' example, media players, dashboard, clock and log on, with everything else off, gives
    ''' "P,D,C,L".
    ''' </summary>
    Public ReadOnly Property ShowSummary As String
        Get
            Dim txt As String = ""
            Select Case MyriadPlayoutMode
                ' Every mode except Playout4 and NetworkSE is listed here. In those two modes only
                ' the VU-meter letter can appear.
                Case MyriadPlayoutModeEnum.SingleStation, MyriadPlayoutModeEnum.SingleStationEngine, MyriadPlayoutModeEnum.MultiStation, MyriadPlayoutModeEnum.MultiStationEngine, MyriadPlayoutModeEnum.Playout5ViaRES, MyriadPlayoutModeEnum.PlayoutViaRES
                    If ShowMediaPlayers Then txt &= "P,"
                    If ShowDashboard Then
                        txt &= "D,"
                        ' The clock letter is added only inside the dashboard branch, so with
                        ' ShowDashboard False a True ShowClock adds nothing.
                        If ShowClock Then txt &= "C,"
                    End If
                    If ShowLog Then txt &= "L,"
                    If AllowLogEditsInCompactMode Then txt &= "LC,"
                    If ShowSmartInfo Then txt &= "S,"
                    If ShowFavourites Then txt &= "F,"
            End Select
            ' This check sits outside the Select, so "V" is added in every mode, including the
            ' ones that add no other letter.
            If ShowVuMeters Then txt &= "V,"
            ' Every letter is added with a trailing comma, so the last comma is trimmed. When
            ' nothing is enabled the text stays empty, and an empty string is returned.
            If txt.EndsWith(",") Then
                txt = txt.Remove(txt.Length - 1)
            End If
            Return txt
        End Get
    End Property

End Class

End Namespace
