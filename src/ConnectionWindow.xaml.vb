' WPF window code-behind that holds a remote connection and raises PropertyChanged when it is
' replaced, so bindings on the window refresh. Under the dark theme, the window is hooked for
' background handling once its native source exists, and its culture is applied on load.
Imports System.Windows
Imports GaldeLio.Common6.UI
Public Class ConnectionWindow
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                    Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        ' The name passed in must match the property name exactly, or bound listeners won't
        ' refresh.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        ' The theme is checked only here, so a later theme switch does not hook an already
        ' initialized window.
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub
    Private Sub ConnectionWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SetFrameworkElementCulture(Me)
    End Sub

    Private _RemoteConnection As Connection.RemoteConnectionBase
    Public Property RemoteConnection As Connection.RemoteConnectionBase
        Get
            Return _RemoteConnection
        End Get
        Set(value As Connection.RemoteConnectionBase)
            ' The Nothing check keeps Equals off a null field. Assigning Nothing while the field
            ' is already Nothing still raises the event.
            If _RemoteConnection Is Nothing OrElse Not _RemoteConnection.Equals(value) Then
                _RemoteConnection = value
                NotifyPropertyChanged("RemoteConnection")
            End If
        End Set
    End Property


End Class
