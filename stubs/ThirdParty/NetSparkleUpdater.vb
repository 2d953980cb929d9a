' Stand-in for NetSparkleUpdater (not served here): only what the project uses. It reads a Sparkle appcast
' and reports newer versions, but never downloads or installs anything.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Xml.Linq

Namespace NetSparkleUpdater.Enums

    Public Enum SecurityMode
        Strict
    End Enum

    Public Enum UpdateStatus
        UpdateAvailable
        UpdateNotAvailable
        CouldNotDetermine
    End Enum

End Namespace

Namespace NetSparkleUpdater.Interfaces

    Public Interface IAssemblyAccessor
        ReadOnly Property AssemblyVersion As String
    End Interface

End Namespace

Namespace NetSparkleUpdater.AssemblyAccessors

    Public Class AssemblyReflectionAccessor
        Implements Interfaces.IAssemblyAccessor

        Private ReadOnly _version As String

        Public Sub New(assemblyName As String)
            Dim name As AssemblyName
            If String.IsNullOrEmpty(assemblyName) Then
                name = Assembly.GetEntryAssembly()?.GetName()
            Else
                name = System.Reflection.AssemblyName.GetAssemblyName(assemblyName)
            End If
            _version = name?.Version?.ToString()
        End Sub

        Public ReadOnly Property AssemblyVersion As String Implements Interfaces.IAssemblyAccessor.AssemblyVersion
            Get
                Return _version
            End Get
        End Property
    End Class

End Namespace

Namespace NetSparkleUpdater.Configurations

    Public Class RegistryConfiguration
        Public Sub New(assemblyAccessor As Interfaces.IAssemblyAccessor)
            Me.AssemblyAccessor = assemblyAccessor
        End Sub

        Public ReadOnly Property AssemblyAccessor As Interfaces.IAssemblyAccessor

        Public Overridable Function BuildRegistryPath() As String
            Dim entry = Assembly.GetEntryAssembly()
            Dim product = entry?.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product
            If String.IsNullOrEmpty(product) Then product = entry?.GetName().Name
            Return "Software\" & product & "\AutoUpdate"
        End Function
    End Class

End Namespace

Namespace NetSparkleUpdater.SignatureVerifiers

    ''' <summary>
    ''' This stand-in never downloads an update, so there is no signature to check.
    ''' </summary>
    Public Class DSAChecker
        Public Sub New(mode As Enums.SecurityMode, publicKey As String, publicKeyFile As String)
        End Sub
    End Class

End Namespace

Namespace NetSparkleUpdater.UI.WPF

    Public Class UIFactory
        ''' <summary>
        ''' The icon is ignored in this stub, whereas NetSparkleUpdater's UIFactory uses it for the
        ''' windows it opens.
        ''' </summary>
        Public Sub New(applicationIcon As System.Windows.Media.ImageSource)
        End Sub

        ''' <summary>
        ''' This stub opens no windows, so it never invokes this callback; the library calls it on
        ''' each update window it creates.
        ''' </summary>
        Public Property ProcessWindowAfterInit As Action(Of System.Windows.Window, UIFactory)
    End Class

    Public Class IconUtilities
        Public Shared Function ToImageSource(icon As System.Drawing.Icon) As System.Windows.Media.ImageSource
            If icon Is Nothing Then Return Nothing
            Dim source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(
                icon.Handle, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
            source.Freeze()
            Return source
        End Function
    End Class

End Namespace

Namespace NetSparkleUpdater

    Public Class AppCastItem
        Public Property Version As String
        Public Property Channel As String
    End Class

    Public Class UpdateInfo
        Public Property Status As Enums.UpdateStatus
        Public Property Updates As List(Of AppCastItem)
    End Class

    Public Class SparkleUpdater
        Implements IDisposable

        Private Shared ReadOnly SparkleNamespace As XNamespace = "http://www.andymatuschak.org/xml-namespaces/sparkle"

        Private _lastResult As UpdateInfo
        Private _loopCancel As CancellationTokenSource

        ''' <summary>
        ''' None of these events is ever raised here, because the stub installs nothing; the library
        ''' raises them before it closes the application to install an update.
        ''' </summary>
        Public Event PreparingToExit(sender As Object, e As CancelEventArgs)
        Public Event PreparingToExitAsync(sender As Object, e As CancelEventArgs)
        Public Event CloseApplicationAsync()

        ''' <summary>
        ''' The signature verifier is dropped in this stub, while the library keeps it as the
        ''' updater's verifier for what it downloads.
        ''' </summary>
        Public Sub New(appcastUrl As String, signatureVerifier As SignatureVerifiers.DSAChecker)
            Me.AppCastUrl = appcastUrl
        End Sub

        Public Property Configuration As Configurations.RegistryConfiguration
        Public Property UIFactory As UI.WPF.UIFactory
        ''' <summary>
        ''' This property is not read in this stub: ShowMessage always goes through the WPF
        ''' application's dispatcher when there is one, whatever this is set to.
        ''' </summary>
        Public Property ShowsUIOnMainThread As Boolean
        Public Property SecurityProtocolType As System.Net.SecurityProtocolType = System.Net.SecurityProtocolType.Tls12
        Public Property AppCastUrl As String

        Public Async Function GetAppCastItemsAsync() As Task(Of List(Of AppCastItem))
            If String.IsNullOrEmpty(AppCastUrl) Then Return Nothing
            Try
                Dim address As New Uri(AppCastUrl)
                Dim data As Byte()
                If address.IsFile Then
                    data = Await Task.Run(Function() File.ReadAllBytes(address.LocalPath))
                ElseIf address.Scheme = Uri.UriSchemeHttp OrElse address.Scheme = Uri.UriSchemeHttps Then
                    ServicePointManager.SecurityProtocol = SecurityProtocolType
                    Using client As New WebClient()
                        data = Await client.DownloadDataTaskAsync(address)
                    End Using
                Else
                    Return Nothing
                End If
                Using stream As New MemoryStream(data)
                    Return ParseAppCast(XDocument.Load(stream))
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' This stub ignores ignoreSkippedVersions and stores no skipped versions, unlike the
        ''' library, which can leave out versions the user chose to skip.
        ''' </summary>
        Public Async Function CheckForUpdatesQuietly(Optional ignoreSkippedVersions As Boolean = False) As Task(Of UpdateInfo)
            Dim items = Await GetAppCastItemsAsync()
            Dim result As New UpdateInfo With {.Status = Enums.UpdateStatus.CouldNotDetermine, .Updates = New List(Of AppCastItem)()}
            Dim current = ParseVersion(If(Configuration?.AssemblyAccessor?.AssemblyVersion,
                                          Assembly.GetEntryAssembly()?.GetName().Version?.ToString()))
            If items IsNot Nothing AndAlso current IsNot Nothing Then
                Dim known = items.Where(Function(i) ParseVersion(i.Version) IsNot Nothing).
                                  OrderByDescending(Function(i) ParseVersion(i.Version)).ToList()
                If known.Count > 0 Then
                    If ParseVersion(known(0).Version) > current Then
                        result.Status = Enums.UpdateStatus.UpdateAvailable
                        result.Updates = known.Where(Function(i) ParseVersion(i.Version) > current).ToList()
                    Else
                        result.Status = Enums.UpdateStatus.UpdateNotAvailable
                    End If
                End If
            End If
            _lastResult = result
            Return result
        End Function

        ''' <summary>
        ''' The argument is not read, and a plain message box naming the newest version stands in
        ''' for the library's update window with its download choices.
        ''' </summary>
        Public Sub ShowUpdateNeededUI(Optional isUpdateAlreadyDownloaded As Boolean = False)
            Dim newest = _lastResult?.Updates?.FirstOrDefault()
            If newest Is Nothing Then Return
            ShowMessage("Version " & newest.Version & " is available." & Environment.NewLine &
                        "Please download it from the project's download page.",
                        "Update available", System.Windows.MessageBoxImage.Information)
        End Sub

        ''' <summary>
        ''' This stub ignores forceInitialCheck and stores no last-check time, whereas the library
        ''' uses these to decide whether the first check runs at once.
        ''' </summary>
        Public Sub StartLoop(doInitialCheck As Boolean, forceInitialCheck As Boolean, checkFrequency As TimeSpan)
            CancelLoop()
            _loopCancel = New CancellationTokenSource()
            Dim token = _loopCancel.Token
            Task.Run(Async Function()
                         Try
                             Dim check = doInitialCheck
                             Do
                                 If check Then
                                     Dim info = Await CheckForUpdatesQuietly()
                                     If info.Status = Enums.UpdateStatus.UpdateAvailable AndAlso Not token.IsCancellationRequested Then
                                         ShowUpdateNeededUI()
                                     End If
                                 End If
                                 If checkFrequency <= TimeSpan.Zero Then Exit Do
                                 Await Task.Delay(checkFrequency, token)
                                 check = True
                             Loop Until token.IsCancellationRequested
                         Catch ex As OperationCanceledException
                         End Try
                     End Function)
        End Sub

        Public Async Function CheckForUpdatesAtUserRequest(Optional ignoreSkippedVersions As Boolean = False) As Task(Of UpdateInfo)
            Dim info = Await CheckForUpdatesQuietly(ignoreSkippedVersions)
            Select Case info.Status
                Case Enums.UpdateStatus.UpdateAvailable
                    ShowUpdateNeededUI()
                Case Enums.UpdateStatus.UpdateNotAvailable
                    ShowMessage("No update was found; you are running the latest version.",
                                "No update", System.Windows.MessageBoxImage.Information)
                Case Else
                    ShowMessage("The update feed could not be read.",
                                "Update check failed", System.Windows.MessageBoxImage.Warning)
            End Select
            Return info
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            CancelLoop()
        End Sub

        Private Sub CancelLoop()
            If _loopCancel Is Nothing Then Return
            _loopCancel.Cancel()
            _loopCancel.Dispose()
            _loopCancel = Nothing
        End Sub

        Private Shared Sub ShowMessage(text As String, caption As String, image As System.Windows.MessageBoxImage)
            Dim show As Action = Sub() System.Windows.MessageBox.Show(text, caption, System.Windows.MessageBoxButton.OK, image)
            Dim app = System.Windows.Application.Current
            If app IsNot Nothing Then
                app.Dispatcher.Invoke(show)
            Else
                show()
            End If
        End Sub

        Private Shared Function ParseAppCast(document As XDocument) As List(Of AppCastItem)
            If document.Root Is Nothing OrElse document.Root.Name.LocalName <> "rss" Then Return Nothing
            Dim channel = document.Root.Element("channel")
            If channel Is Nothing Then Return Nothing
            Dim items As New List(Of AppCastItem)
            For Each item In channel.Elements("item")
                Dim enclosure = item.Element("enclosure")
                If enclosure Is Nothing Then Continue For
                items.Add(New AppCastItem With {
                    .Version = enclosure.Attribute(SparkleNamespace + "version")?.Value,
                    .Channel = If(item.Element(SparkleNamespace + "channel")?.Value, "")})
            Next
            Return items
        End Function

        ' Parses a version string, filling missing parts with 0 so "1.2" equals "1.2.0.0"; Nothing when unparsable.
        Private Shared Function ParseVersion(text As String) As Version
            Dim parsed As Version = Nothing
            If text Is Nothing OrElse Not Version.TryParse(text.Trim(), parsed) Then Return Nothing
            Return New Version(parsed.Major, parsed.Minor, Math.Max(parsed.Build, 0), Math.Max(parsed.Revision, 0))
        End Function
    End Class

End Namespace
