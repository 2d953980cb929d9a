' Stand-in for Telerik UI for WPF (not served here): only what the project uses.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>

Namespace Telerik.Windows.Controls

    Public Class Office2019Palette
        Private Shared ReadOnly _palette As New Office2019Palette()

        Public Shared ReadOnly Property Palette As Office2019Palette
            Get
                Return _palette
            End Get
        End Property

        ''' <summary>
        ''' Fixed dark colours in this stub; Telerik's Office2019 palette takes its colours from its
        ''' colour variation, which is light unless another is loaded.
        ''' </summary>
        Public Property AlternativeBackgroundColor As Color = Color.FromRgb(&H2B, &H2B, &H2B)
        Public Property MainBackgroundColor As Color = Color.FromRgb(&H1E, &H1E, &H1E)
        Public Property MainForegroundColor As Color = Color.FromRgb(&HF0, &HF0, &HF0)
        Public Property ReadOnlyBackgroundColor As Color = Color.FromRgb(&H33, &H33, &H33)
        Public Property AccentBackgroundColor As Color = Color.FromRgb(&H3C, &H7F, &HB1)
    End Class

    Public Class RadMenu
        Inherits Menu
    End Class

    Public Class RadMenuItem
        Inherits MenuItem
    End Class

    Public Class RadMenuSeparatorItem
        Inherits Separator
    End Class

    Public Class RadDropDownButton
        Inherits Button

        Public Shared ReadOnly DropDownContentProperty As DependencyProperty =
            DependencyProperty.Register("DropDownContent", GetType(Object), GetType(RadDropDownButton))

        Public Shared ReadOnly DropDownOpeningEvent As RoutedEvent =
            EventManager.RegisterRoutedEvent("DropDownOpening", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RadDropDownButton))

        Public Property DropDownContent As Object
            Get
                Return GetValue(DropDownContentProperty)
            End Get
            Set(value As Object)
                SetValue(DropDownContentProperty, value)
            End Set
        End Property

        Public Custom Event DropDownOpening As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                [AddHandler](DropDownOpeningEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedEventHandler)
                [RemoveHandler](DropDownOpeningEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Each click builds a fresh Popup under the button, first taking the content out of any
        ''' earlier one; Telerik's button keeps a single drop-down whose IsOpen it manages itself.
        ''' </summary>
        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            [RaiseEvent](New RoutedEventArgs(DropDownOpeningEvent, Me))

            Dim content = TryCast(DropDownContent, UIElement)
            If content Is Nothing Then Return

            Dim previous = TryCast(LogicalTreeHelper.GetParent(content), Popup)
            If previous IsNot Nothing Then
                previous.IsOpen = False
                previous.Child = Nothing
            End If

            Dim popup As New Popup With {.StaysOpen = False, .PlacementTarget = Me, .Placement = PlacementMode.Bottom}
            ' The popup is not in the button's tree, so pass the button's DataContext on for bindings.
            popup.SetBinding(FrameworkElement.DataContextProperty, New Binding("DataContext") With {.Source = Me})
            popup.Child = content
            popup.IsOpen = True
        End Sub
    End Class

    Public Class RadPasswordBox
        Inherits ContentControl

        Private ReadOnly _box As New PasswordBox()

        Public Sub New()
            Content = _box
        End Sub

        Public Property Password As String
            Get
                Return _box.Password
            End Get
            Set(value As String)
                _box.Password = If(value, "")
            End Set
        End Property
    End Class

End Namespace
