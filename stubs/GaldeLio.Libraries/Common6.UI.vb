' Stand-in for the maker's GaldeLio.Common6.UI library (not available here): only the members the
' project uses. Theme, window background and the profile picker are plain stand-ins: the theme is
' only recorded, windows keep their own look and the picker returns the last profile unasked.
Imports System.Collections.ObjectModel
Imports System.Windows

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
        ''' Returns the profile already selected in the params, or "Profile1" when there is none.
        ''' </summary>
        Public Shared Function Show(locations As ProfileDescription.LocationTypeFlags, owner As Window, params As SelectProfileParams) As String
            If String.IsNullOrEmpty(params.SelectedProfileName) Then params.SelectedProfileName = "Profile1"
            Return params.SelectedProfileName
        End Function
    End Class

End Namespace
