' Stand-in for the maker's GaldeLio.Common6.UI library (not available here): only the members the
' project uses. Theme and window background are plain stand-ins: the theme is only recorded and
' windows keep their own look. The profile picker is a plain dialog built in code.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI

    Public Class TelerikMethods
        Public Enum ThemeEnum
            Light
            Dark
        End Enum

        Public Shared ReadOnly Property Current As New TelerikMethods

        Public Property Theme As ThemeEnum = ThemeEnum.Light

        Public ReadOnly Property IsDarkTheme As Boolean
            Get
                Return Theme = ThemeEnum.Dark
            End Get
        End Property

        Public Shared Sub SetTheme(theme As ThemeEnum, dictionaries As Collection(Of ResourceDictionary))
            Current.Theme = theme
        End Sub
    End Class

    Public Class BackgroundColourManager
        Public Shared Sub HookWindowForBackground(window As Window)
        End Sub
    End Class

    Public Class CommonUIShared
        ''' <summary>
        ''' This stand-in writes no debug log of its own, so the configuration is not kept.
        ''' </summary>
        Public Shared Sub SetDebugMode(config As DebugConfig)
        End Sub
    End Class

    Public Class ProfileDescription
        <Flags>
        Public Enum LocationTypeFlags
            [Default] = 1
        End Enum
    End Class

    Public Class SelectProfileParams
        Public Property SelectedProfileName As String
    End Class

    Public Class SelectProfileWindow
        ''' <summary>
        ''' Lists the profile folders with the params' profile selected. OK puts the chosen name into
        ''' the params and answers it; Cancel answers "".
        ''' </summary>
        Public Shared Function Show(locations As ProfileDescription.LocationTypeFlags, owner As Window, params As SelectProfileParams) As String
            Dim profileList As New ListBox With {.ItemsSource = Profiles.GetProfileNames(), .SelectedItem = params.SelectedProfileName, .MinWidth = 200, .MinHeight = 120}
            If Not StandInDialog.ShowDialog("Select Profile", profileList, owner) OrElse profileList.SelectedItem Is Nothing Then Return ""
            params.SelectedProfileName = CStr(profileList.SelectedItem)
            Return params.SelectedProfileName
        End Function
    End Class

    ''' <summary>
    ''' The dialogs of these stand-ins: their content above OK and Cancel.
    ''' </summary>
    Friend Module StandInDialog
        ''' <summary>
        ''' True when OK closed the dialog.
        ''' </summary>
        Friend Function ShowDialog(title As String, content As UIElement, owner As Window) As Boolean
            Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(4)}
            Dim cancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(4)}
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(okButton)
            buttons.Children.Add(cancelButton)
            Dim layout As New StackPanel With {.Margin = New Thickness(8)}
            layout.Children.Add(content)
            layout.Children.Add(buttons)
            Dim dialog As New Window With {.Title = title, .Content = layout, .Owner = owner, .SizeToContent = SizeToContent.WidthAndHeight,
                                           .ResizeMode = ResizeMode.NoResize, .ShowInTaskbar = owner Is Nothing,
                                           .WindowStartupLocation = If(owner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)}
            AddHandler okButton.Click, Sub() dialog.DialogResult = True

            ' Shown before any other window (the profile picker at start), the application would
            ' shut down as this one closes.
            Dim app = Application.Current
            Dim previousShutdownMode = If(app?.ShutdownMode, ShutdownMode.OnLastWindowClose)
            If app IsNot Nothing Then app.ShutdownMode = ShutdownMode.OnExplicitShutdown
            Try
                Return dialog.ShowDialog().GetValueOrDefault()
            Finally
                If app IsNot Nothing Then app.ShutdownMode = previousShutdownMode
            End Try
        End Function
    End Module

End Namespace
