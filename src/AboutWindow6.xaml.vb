Imports System.Reflection
Imports System.Windows
Imports GaldeLio.MyriadPlayoutRemote6.My.Resources
Imports Prism.Commands

''' <summary>
''' Interaction logic for AboutWindow.xaml
''' </summary>
Friend Class AboutWindow

    Private ReadOnly _WindowWatcher As New Common6.Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' Set in the Loaded handler and read by the license link handler, so the link relies on Loaded
    ''' having run first.
    ''' </summary>
    Private _AdditionalLicenseTextFilename As String

    Public Shared Property DisplayCommand As DelegateCommand(Of Window) = New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)

    ''' <summary>
    ''' ShowDialog blocks until the dialog closes, so Close runs only after ShowDialog has returned.
    ''' </summary>
    Public Shared Sub ExecuteDisplay(owner As Window)
        Dim win As New AboutWindow With {
            .Owner = owner
        }

        win.ShowDialog()
        win.Close()

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        ' Setting DialogResult on a modal window closes it and lets ShowDialog in ExecuteDisplay
        ' return.
        DialogResult = True
    End Sub


    Public Function GetInformationalVersion(myAssembly As Assembly) As String
        ' Reads ProductVersion from the version resource of the file at the assembly's location,
        ' which can carry text beyond the four-part numeric version.
        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        Return versionInfo.ProductVersion
    End Function

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim appName As String
        If My.Application.Info.Title <> "" Then
            appName = My.Application.Info.Title
        Else
            appName = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Title = String.Format(GeneralResources.About0Text, appName)

        productnameTextBlock.Text = My.Application.Info.ProductName

        Dim exeVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location)
        Dim fileVersion As String = exeVersion.FileVersion
        Dim productVersion As String = GetInformationalVersion(Application.ResourceAssembly)
        ' Visual Basic string comparison treats Nothing as empty, so the assembly version is used
        ' both when the product version is null and when it is empty.
        If productVersion <= "" Then
            productVersion = My.Application.Info.Version.ToString
        End If
        versionTextBlock.Text = String.Format(GeneralResources.Version0V1Text, productVersion, fileVersion)

        ' Build numbers above 17000 are read as a packed date: the thousands give the years after
        ' 2000 and the remainder gives the day of the year, while the private part holds hours and
        ' minutes as HHMM.
        If exeVersion.FileBuildPart > 17000 Then
            Dim buildDate As New DateTime
            Dim datePart As Integer = exeVersion.FileBuildPart
            Dim timePart As Integer = exeVersion.FilePrivatePart

            Try
                ' For example, a build part of 23145 gives 23 years and day 145: adding 145 days
                ' to 1 January and then taking one away lands on the 145th day. A private part of
                ' 1430 then adds 14 hours and 30 minutes. An invalid day count or time throws, and
                ' the built text is left as it was.
                buildDate = New DateTime(2000 + (datePart \ 1000), 1, 1)
                buildDate = buildDate.AddDays(datePart Mod 1000)
                buildDate = buildDate.AddDays(-1)
                buildDate = buildDate.AddHours(timePart \ 100)
                buildDate = buildDate.AddMinutes(timePart Mod 100)
                builtTextBlock.Text = String.Format(GeneralResources.Built0Text, buildDate.ToString)
            Catch ex As Exception
            End Try
        Else
            builtTextBlock.Text = ""
        End If

        copyrightTextBlock.Text = My.Application.Info.Copyright

        companyTextBlock.Text = My.Application.Info.CompanyName

        descriptionTextBlock.Text = My.Application.Info.Description

        _AdditionalLicenseTextFilename = IO.Path.Combine(My.Application.Info.DirectoryPath, "License.txt")
        AdditionaLicenseTextBlock.Visibility = If(IO.File.Exists(_AdditionalLicenseTextFilename), Visibility.Visible, Visibility.Collapsed)

    End Sub

    Private Sub LicenseHyperLink_Click(sender As Object, e As RoutedEventArgs) Handles LicenseHyperLink.Click
        _WindowWatcher.TrackEvent("LicenseHyperLink")
        Try
            Process.Start(_AdditionalLicenseTextFilename)
        Catch ex As Exception
        End Try

    End Sub

End Class
