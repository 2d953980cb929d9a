' Gathers WPF helpers in one module: packing colors into integers, searching the visual tree for
' ancestors and descendants, sizing, centering and clamping windows against the screens, changing
' Win32 window styles and z-order through user32, and applying a culture to the process and to
' elements. SetApplicationDefaultCulture stores CommonDefaultCultureCodeOverride and sets the
' thread cultures, and SetFrameworkElementCulture reads that override first. WindowCenterer hooks
' a window's SizeChanged event to CenterOverElement, so the window is re-centered each time its
' size changes. Several helpers marshal through the UI object's Dispatcher, while the rest touch
' UI objects directly and need the owning thread. Many swallow exceptions, so a failure leaves the
' window as it was.
Imports GaldeLio.Common6.CommonMethods
Imports System.Globalization
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Prism.Commands
Imports System.Windows.Threading
Imports System.Windows.Interop

Module HelperWpf

    ''' <summary>
    ''' Margins in device pixels, kept from each edge of the working area when SizeWindowForDisplay
    ''' shrinks a window, so the size shrinks by twice the margin.
    ''' </summary>
    Private Const WINDOWSIZE_VERT_OFFSET As Integer = 128
    Private Const WINDOWSIZE_HORZ_OFFSET As Integer = 128

    ''' <summary>
    ''' The True flag makes any use of this field a compile error, so callers must use the shared
    ''' override that the culture methods read.
    ''' </summary>
    <Obsolete("Use Common6.CommonMethods.CommonDefaultCultureCodeOverride instead", True)>
    Public DefaultCultureCodeOverride As String

    ''' <summary>
    ''' The bytes are B, G, R, A, so on a little-endian machine the result is 0xAARRGGBB. For
    ''' example, A=FF, R=12, G=34, B=56 gives &amp;HFF123456, which is negative as an Int32 whenever
    ''' alpha is 80 or higher.
    ''' </summary>
    Friend Function ToArgb(ByRef color As Windows.Media.Color) As Integer
        Return BitConverter.ToInt32(New Byte() {color.B, color.G, color.R, color.A}, 0)
    End Function

    ''' <summary>
    ''' Same layout as ToArgb with the top byte forced to zero, so the example color gives
    ''' &amp;H00123456 and the result is never negative.
    ''' </summary>
    Friend Function ToRgb(ByRef color As Windows.Media.Color) As Integer
        Return BitConverter.ToInt32(New Byte() {color.B, color.G, color.R, 0}, 0)
    End Function

    ''' <summary>
    ''' The bytes are reversed to R, G, B, so the example color packs as &amp;H00563412, with red in
    ''' the low byte and blue in byte two.
    ''' </summary>
    Friend Function ToRgbReversed(ByRef color As Windows.Media.Color) As Integer
        Return BitConverter.ToInt32(New Byte() {color.R, color.G, color.B, 0}, 0)
    End Function

    ''' <summary>
    ''' A no-op delegate target for Refresh, which runs it only so that the dispatcher queue drains.
    ''' </summary>
    Private Sub EmptyMethod()

    End Sub

    ''' <summary>
    ''' Forces the given UIElement to be refreshed - if necessary.
    ''' </summary>
    ''' <remarks>Use sparingly - heavy on CPU</remarks>
    Friend Sub Refresh(uiElement As UIElement)
        ' Invoke blocks until the dispatcher reaches Render priority, so queued layout and render
        ' work of equal or higher priority runs before the empty call returns.
        Try
            uiElement.Dispatcher.Invoke(DispatcherPriority.Render, CType(AddressOf EmptyMethod, Action))
        Catch ex As Exception
            'Ignore 
        End Try
    End Sub

    Public Sub SizeWindowForDisplay(window As Window)

        ' Fixed-size windows are left alone, because shrinking them could hide content the user
        ' cannot resize back into view.
        If window.ResizeMode = ResizeMode.NoResize Then Return

        Dim winWidth = (window.Width) 'Window now knows how the size of it's controls so should have been set to give best size based on those controls
        Dim winHeight = (window.Height)
        Dim dpiX As Double = 1
        Dim dpiY As Double = 1
        ' DpiScale values are ratios of device pixels to DIPs (1.0 at 96 dpi) and replace the
        ' defaults of 1 set just above.
        Dim dpiObj = VisualTreeHelper.GetDpi(window)
        dpiX = dpiObj.DpiScaleX
        dpiY = dpiObj.DpiScaleY

        'Make sure window will fit on editing display
        ' The window's centre is turned from DIPs into device pixels to find its screen.
        Dim workingArea = Forms.Screen.FromPoint(New System.Drawing.Point(CInt((window.Left + window.Width / 2) * dpiX), CInt((window.Top + window.Height / 2) * dpiY))).WorkingArea

        ' Example: 800 DIPs tall at 1.5 is 1200 px, over a 1040 px working area starting at 0, so
        ' Height becomes (1040 - 256) / 1.5 ≈ 522.7 and Top becomes 128 / 1.5 ≈ 85.3. The offsets
        ' are taken from the working area's own edge, so the window stays on its monitor.
        If (winHeight * dpiY) >= workingArea.Height Then
            window.Height = (workingArea.Height - WINDOWSIZE_VERT_OFFSET * 2) / dpiY 'Window is taller than on screen
            window.Top = (workingArea.Top + WINDOWSIZE_VERT_OFFSET) / dpiY
        End If
        ' Width is handled independently of height with the same formula, so a window can be
        ' shrunk and moved on one axis, on both, or on neither.
        If (winWidth * dpiX) >= workingArea.Width Then
            window.Width = (workingArea.Width - WINDOWSIZE_HORZ_OFFSET * 2) / dpiX 'Window is wider than on screen
            window.Left = (workingArea.Left + WINDOWSIZE_HORZ_OFFSET) / dpiX
        End If

    End Sub

    ''' <summary>
    ''' Walks only the visual parent chain, recursing one level at a time, and returns the nearest
    ''' ancestor that is a T. The child itself is never tested, and the result is Nothing once the
    ''' root is passed.
    ''' </summary>
    Friend Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T
        'Find direct parent (logical or visual)
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)


        If parent Is Nothing Then
            Return Nothing
        End If

        Dim result As T = TryCast(parent, T)

        If result IsNot Nothing Then
            Return result
        Else
            Return FindParent(Of T)(parent)
        End If
    End Function

    ''' <summary>
    ''' Searches the visual tree for first visual child of given type
    ''' </summary>
    ''' <remarks>Must have reference to PresentationCore.dll for this to work</remarks>
    Friend Function FindVisualChild(Of TChildItem As DependencyObject)(obj As DependencyObject) As TChildItem

        ' Depth-first pre-order search: a matching child is returned at once, and a non-matching
        ' child's whole subtree is searched before its next sibling. The result is therefore the
        ' first match in tree order, not necessarily the shallowest one.
        If obj Is Nothing Then Return Nothing

        For i As Integer = 0 To Windows.Media.VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is TChildItem Then
                Return CType(child, TChildItem)
            Else
                Dim childItem As TChildItem = FindVisualChild(Of TChildItem)(child)
                If childItem IsNot Nothing Then
                    Return childItem
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' With a null or empty childName, the first T found depth-first is returned. With a name, a
    ''' T-typed child whose Name differs is skipped together with its subtree, because only non-T
    ''' children are recursed into.
    ''' </summary>
    Public Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T

        If parent Is Nothing Then
            Return Nothing
        End If

        Dim foundChild As T = Nothing
        ' foundChild stays Nothing when no child matches, and a result from a recursive call stops
        ' the loop so later siblings are not searched.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim childType As T = TryCast(child, T)
            If childType Is Nothing Then
                foundChild = FindVisualChild(Of T)(child, childName)
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            ElseIf Not String.IsNullOrEmpty(childName) Then
                Dim frameworkElement As FrameworkElement = TryCast(child, FrameworkElement)
                If frameworkElement IsNot Nothing AndAlso frameworkElement.Name = childName Then
                    foundChild = DirectCast(child, T)
                    Exit For
                End If
            Else
                foundChild = DirectCast(child, T)
                Exit For
            End If
        Next
        Return foundChild
    End Function

    ''' <summary>
    ''' Returns all visual children matching the given type
    ''' </summary>
    Friend Iterator Function FindVisualChildren(Of T As DependencyObject)(parent As DependencyObject) As IEnumerable(Of T)
        ' The iterator runs lazily as the caller enumerates it. Each child that is a T is yielded
        ' before its own descendants, so nested matches such as a panel inside a panel both
        ' appear, in pre-order.
        If parent IsNot Nothing Then
            For childIndex As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, childIndex)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Yield DirectCast(child, T)
                End If
                For Each descendant In FindVisualChildren(Of T)(child)
                    Yield descendant
                Next
            Next
        End If
    End Function


    ''' <summary>
    ''' Returns all visual children matching given type and name
    ''' </summary>
    Friend Iterator Function FindVisualChildren(Of T As DependencyObject)(parent As DependencyObject, childName As String) As IEnumerable(Of T)
        ' Each match is yielded once: a direct child is tested here, and deeper matches come from
        ' the unnamed overload and are filtered by Name. Unlike the named FindVisualChild,
        ' subtrees under a non-matching T are still searched.
        If parent IsNot Nothing Then
            For childIndex As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, childIndex)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Dim frameworkElement As FrameworkElement = TryCast(child, FrameworkElement)
                    If frameworkElement IsNot Nothing AndAlso frameworkElement.Name = childName Then
                        Yield DirectCast(child, T)
                    End If
                End If
                For Each descendant In FindVisualChildren(Of T)(child)
                    Dim descendantElement As FrameworkElement = TryCast(descendant, FrameworkElement)
                    If descendantElement IsNot Nothing AndAlso descendantElement.Name = childName Then
                        Yield descendant
                    End If
                Next
            Next
        End If
    End Function

    ''' <summary>
    ''' An empty name matches any open window of type T. Otherwise the match uses String.Equals,
    ''' which is ordinal and case-sensitive. Application.Current must exist.
    ''' </summary>
    Friend Function IsWindowOpen(Of T As Window)(Optional name As String = "") As Boolean
        If String.IsNullOrEmpty(name) Then
            Return Application.Current.Windows.OfType(Of T)().Any()
        Else
            Return Application.Current.Windows.OfType(Of T)().Any(Function(w) w.Name.Equals(name))
        End If
    End Function

    Public Class TopMostMessageBox
        ''' <summary>
        ''' Without an Application there is no dispatcher to use, so this overload shows an ordinary
        ''' unowned box. With one, the box is always shown on the dispatcher thread.
        ''' </summary>
        Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage) As MessageBoxResult

            If Application.Current Is Nothing Then
                Return MessageBox.Show(messageBoxText, caption, button, icon)
            ElseIf Application.Current.Dispatcher.CheckAccess() Then
                'same threads, so we can use this simplified show method
                Return ShowOverTopmostOwner(Function(owner) MessageBox.Show(owner, messageBoxText, caption, button, icon))
            Else
                'we are on different thread
                Return Application.Current.Dispatcher.Invoke(Of MessageBoxResult)(Function() ShowOverTopmostOwner(Function(owner) MessageBox.Show(owner, messageBoxText, caption, button, icon)))
            End If
        End Function

        ''' <summary>
        ''' The hidden owner is given a handle, so the box really is owned by a topmost window, and
        ''' is closed once the box is answered, so it does not stay among the application's
        ''' windows.
        ''' </summary>
        Private Shared Function ShowOverTopmostOwner(show As Func(Of Window, MessageBoxResult)) As MessageBoxResult
            ' The owner is never shown. It exists only so the box inherits Topmost, and it is
            ' created on whichever thread runs this method.
            Dim owner As New Window With {.Topmost = True}
            Try
                Call New Interop.WindowInteropHelper(owner).EnsureHandle()
                Return show(owner)
            Finally
                owner.Close()
            End Try
        End Function

        ''' <summary>
        ''' Unlike the overload above, this one also uses the hidden topmost owner when no
        ''' Application exists, since that path runs on the calling thread.
        ''' </summary>
        Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage, ByVal defaultResult As MessageBoxResult) As MessageBoxResult
            'lets make our own topmost MessageBox manually if current calling thread is not same as Dispatcher thread


            If Application.Current Is Nothing _
            OrElse Application.Current.Dispatcher.CheckAccess() Then

                'same threads, so we can use this simplified show method
                Return ShowOverTopmostOwner(Function(owner) MessageBox.Show(owner, messageBoxText, caption, button, icon, defaultResult))

            Else
                'we are on different thread
                Return Application.Current.Dispatcher.Invoke(Of MessageBoxResult)(Function() ShowOverTopmostOwner(Function(owner) MessageBox.Show(owner, messageBoxText, caption, button, icon, defaultResult)))

            End If

        End Function
    End Class

    ''' <summary>
    ''' Returns the first T in Application.Current.Windows order, optionally matched by exact Name,
    ''' or Nothing when none matches.
    ''' </summary>
    Friend Function GetExistingWindow(Of T As Window)(Optional name As String = "") As T

        If String.IsNullOrEmpty(name) Then
            Return Application.Current.Windows.OfType(Of T)().FirstOrDefault()
        Else
            Return Application.Current.Windows.OfType(Of T)().FirstOrDefault(Function(w) w.Name.Equals(name))
        End If

    End Function

    Friend Sub CenterOverRect(window As Window, x As Double, y As Double, w As Double, h As Double)

        If window Is Nothing Then Exit Sub

        With window

            ' ActualWidth is zero until the first layout pass, so the requested Width is used
            ' before the window has been measured.
            Dim winWidth = If(.ActualWidth = 0, .Width, .ActualWidth)
            Dim winHeight = If(.ActualHeight = 0, .Height, .ActualHeight)

            ' Width is NaN when sized to content and not yet laid out, so in that case, or with a
            ' zero or infinite size, the window is left where it is.
            If Double.IsNaN(winWidth) OrElse Double.IsNaN(winHeight) OrElse Double.IsInfinity(winWidth) OrElse Double.IsInfinity(winHeight) OrElse winWidth = 0 OrElse winHeight = 0 Then
                Exit Sub
            End If

            Dim r As New Rect(x, y, w, h)

            If r.Equals(Rect.Empty) Then
                r = CType(.Owner?.Clip?.Bounds, Rect)
            End If

            If r.Equals(Rect.Empty) Then
                Exit Sub
            End If

            ' Example: rect X=100, Width=1000 and window width 400 give Left = 100 + (1000 - 400)
            ' / 2 = 400. Results below zero are clamped to 0, so nothing is placed at negative
            ' coordinates.
            .Left = Math.Max(0, r.X + ((r.Width - winWidth) / 2))
            .Top = Math.Max(0, r.Y + ((r.Height - winHeight) / 2))

        End With

    End Sub

    ''' <summary>
    ''' VB names are case-insensitive, so winwidth and winWidth below refer to the same local.
    ''' </summary>
    Friend Sub CenterOverElement(window As Window, element As FrameworkElement)

        If Window Is Nothing OrElse element Is Nothing Then Exit Sub

        With window

            Dim winwidth = If(.ActualWidth = 0, .Width, .ActualWidth)
            Dim winheight = If(.ActualHeight = 0, .Height, .ActualHeight)

            If Double.IsNaN(winWidth) OrElse Double.IsNaN(winHeight) OrElse Double.IsInfinity(winWidth) OrElse Double.IsInfinity(winHeight) OrElse winWidth = 0 OrElse winHeight = 0 Then
                Exit Sub
            End If

            Dim e = element

            If e Is Nothing Then e = .Owner
            If e Is Nothing OrElse e.Dispatcher Is Nothing Then Exit Sub

            Dim screenPoint As Point
            Dim pres As PresentationSource
            Dim pt As Point
            Dim elementWidth, elementHeight As Double
            Try

                ' The element belongs to its own dispatcher thread, so its screen position and
                ' size are read through Invoke. PointToScreen returns device pixels, which
                ' TransformFromDevice converts back to DIPs to match Left and Top.
                e.Dispatcher.Invoke(
                    Sub()
                        screenPoint = e.PointToScreen(New Point(0, 0))
                        pres = PresentationSource.FromVisual(e)
                        pt = pres.CompositionTarget.TransformFromDevice.Transform(screenPoint)
                        elementWidth = e.ActualWidth
                        elementHeight = e.ActualHeight
                    End Sub)


                ' Example: an element at X=300 DIPs and 600 wide with a 200-wide window gives Left
                ' = 300 + (600 - 200) / 2 = 500, clamped to at least 0. If Invoke throws, the
                ' values are never assigned and the window stays put.
                .Left = Math.Max(0, pt.X + ((elementWidth - winwidth) / 2))
                .Top = Math.Max(0, pt.Y + ((elementHeight - winheight) / 2))

            Catch ex As Exception
                'Most likely dispatcher shutdown

            End Try

        End With


    End Sub

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' 0 and 1 are the Win32 insert-after values for top and bottom of the z-order.
    ''' </summary>
    Private ReadOnly HWND_TOP As IntPtr = New IntPtr(0) 'Raise this window to the top of the window hierarchy

    Private ReadOnly HWND_BOTTOM As IntPtr ' Lower this window to the bottom of the window hierarchy
    Private Const SWP_NOSIZE As UInteger = &H1UI ' Retains the current size (ignores the width and height parameters).
    Private Const SWP_NOMOVE As UInteger = &H2UI ' Retains the current position (ignores the X and Y parameters).

    ''' <summary>
    ''' A module's Sub New is its shared constructor, which runs before the module is first used, so
    ''' HWND_BOTTOM is set before SendWindowToBack can read it.
    ''' </summary>
    Sub New()
        HWND_BOTTOM = New IntPtr(1)
    End Sub

    Public Sub SendWindowToBack(window As Window)
        Try
            window.Dispatcher.Invoke(
                Sub()
                    ' SWP_NOMOVE and SWP_NOSIZE make SetWindowPos ignore the zero position and
                    ' size, so only the z-order changes. The handle is read on the window's own
                    ' thread.
                    SetWindowPos(New WindowInteropHelper(window).Handle, HWND_BOTTOM, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
                End Sub)
        Catch ex As Exception
            'most likely setwindowpos failed
        End Try
    End Sub

    ''' <summary>
    ''' Adjusts given window to ensure it is entirely vissable
    ''' </summary>
    Public Sub EnsureWindowIsOnScreen(window As Window)
        Try
            ' The bounds are the virtual screen, the rectangle spanning all monitors, so a window
            ' can still end up in a gap between monitors of different sizes.
            If window.Top < SystemParameters.VirtualScreenTop Then
                window.Top = SystemParameters.VirtualScreenTop
            End If

            If window.Left < SystemParameters.VirtualScreenLeft Then
                window.Left = SystemParameters.VirtualScreenLeft
            End If

            ' The right and bottom checks run after left and top, so a window larger than the
            ' virtual screen ends up aligned to the right or bottom edge. With NaN sizes these
            ' comparisons are False and nothing moves. Example: virtual left 0, width 1920, window
            ' Left 1800, Width 400 gives Left = 1520.
            If (window.Left + window.Width) > SystemParameters.VirtualScreenLeft + SystemParameters.VirtualScreenWidth Then
                window.Left = SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft - window.Width
            End If

            If (window.Top + window.Height) > SystemParameters.VirtualScreenTop + SystemParameters.VirtualScreenHeight Then
                window.Top = SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop - window.Height
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SetApplicationDefaultCulture(cultureCode As String)
        If String.IsNullOrWhiteSpace(cultureCode) Then Return
        ' The override is stored before the culture is validated, so it stays set even when
        ' CreateSpecificCulture throws for an unknown name.
        CommonDefaultCultureCodeOverride = cultureCode
        Try
            ___BRDebug.Append($"Setting Application Culture to '{cultureCode}'", Common6.DebugMode.Information, DebugIndent.None)
            Console.WriteLine("Setting application culture to {0}", cultureCode)
            ' CreateSpecificCulture turns a neutral name into a specific culture, for example "de"
            ' into "de-DE".
            Dim cultureInfo = Globalization.CultureInfo.CreateSpecificCulture(cultureCode)
            ' The Default* properties cover threads that have not set their own culture. The
            ' current thread already has one, so it is set explicitly below.
            CultureInfo.DefaultThreadCurrentCulture = cultureInfo
            CultureInfo.DefaultThreadCurrentUICulture = cultureInfo
            System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo
            System.Threading.Thread.CurrentThread.CurrentUICulture = cultureInfo
        Catch ex As Exception
            Console.WriteLine("Failed to set application culture to {0},{1}", cultureCode, ex.Message)
        End Try

    End Sub

    Public Sub SetFrameworkElementCulture(element As FrameworkElement)
        Try
            ' VB string comparison treats Nothing as "", so both a Nothing and an empty override
            ' skip this branch.
            If CommonDefaultCultureCodeOverride > "" Then

                ' WPF formats bound values with the element's Language, not with the thread
                ' culture. If the override is not a valid language tag, the exception is swallowed
                ' and the thread culture is used below.
                element.Language = System.Windows.Markup.XmlLanguage.GetLanguage(CommonDefaultCultureCodeOverride)
                Return

            End If
        Catch ex As Exception

        End Try

        Try
            element.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Calls CanExecuteChanged for all command properties within given collection
    ''' </summary>
    Friend Sub RaiseAllDelegateCommandCanExecutes(owner As Object)

        If owner Is Nothing Then Exit Sub

        ' GetProperties returns public properties only. IsSubclassOf excludes properties declared
        ' exactly as DelegateCommandBase or as ICommand, so only properties typed as a derived
        ' command class are raised.
        For Each prop As PropertyInfo In New List(Of PropertyInfo)(owner.GetType.GetProperties())

            'Check each property value and raise canexecute if command
            If prop.PropertyType.IsSubclassOf(GetType(DelegateCommandBase)) Then
                Dim command As DelegateCommandBase = DirectCast(prop.GetValue(owner, Nothing), DelegateCommandBase)

                If command IsNot Nothing Then
                    Try
                        ' For a DispatcherObject the raise is queued with BeginInvoke on its
                        ' thread, so handlers run there after this loop returns. owner.Dispatcher
                        ' is reached through late binding because owner is typed Object.
                        If TypeOf owner Is DispatcherObject Then
                            owner.Dispatcher.BeginInvoke(New Action(Sub() command.RaiseCanExecuteChanged()))
                        Else
                            command.RaiseCanExecuteChanged()
                        End If
                    Catch ex As Exception
                        'probably a shut down issue
                    End Try
                End If

            End If

        Next
    End Sub

    <Obsolete("Use SetFrameworkElementCulture instead")>
    Public Sub SetLanguage(window As Window)

        ' Unlike SetFrameworkElementCulture, this ignores CommonDefaultCultureCodeOverride and
        ' uses only the current thread's culture.
        window.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

    End Sub

    Public Sub RemoveWindowControlBoxes(window As Window)
        ' Handle is zero until the window's native window exists, so calls made before it is shown
        ' or source-initialized change nothing.
        Dim hwnd = New WindowInteropHelper(window).Handle

        If hwnd.ToInt32 <> 0 Then
            ' Clearing these style bits removes the title-bar buttons and the matching system menu
            ' commands.
            Dim style As Long = NativeMethods.GetWindowLong(hwnd, GWL_STYLE)
            style = style And Not WS_MINIMIZEBOX
            style = style And Not WS_MAXIMIZEBOX
            NativeMethods.SetWindowLong(hwnd, GWL_STYLE, CInt(style))
        End If
    End Sub


    Public Sub DisableMinimizeButton(window As Window)
        Dim hwnd = New WindowInteropHelper(window).Handle

        If hwnd.ToInt32 <> 0 Then
            Dim style As Long = NativeMethods.GetWindowLong(hwnd, GWL_STYLE)
            style = style And Not WS_MINIMIZEBOX
            NativeMethods.SetWindowLong(hwnd, GWL_STYLE, CInt(style))
        End If
    End Sub

    Public Sub DisableMaximizeButton(window As Window)
        Dim hwnd = New WindowInteropHelper(window).Handle

        If hwnd.ToInt32 <> 0 Then
            Dim style As Long = NativeMethods.GetWindowLong(hwnd, GWL_STYLE)
            style = style And Not WS_MAXIMIZEBOX
            NativeMethods.SetWindowLong(hwnd, GWL_STYLE, CInt(style))
        End If
    End Sub

    ''' <summary>
    ''' Standard Win32 values: the style index and the maximize and minimize box style bits.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000

    ''' <summary>
    ''' Keeps a window centered over an element, or over its owner, by recentering on every
    ''' SizeChanged until it is disposed.
    ''' </summary>
    Friend Class WindowCenterer
        Implements IDisposable

        Private _ElementToCenterOver As FrameworkElement

        Private WithEvents _WindowToCenter As Window

        ''' <summary>
        ''' With neither an element nor an owner, the window is centered on the primary screen,
        ''' skipped when the size did not really change. Example: screen width 1920 and new width
        ''' 800 give Left = 560.
        ''' </summary>
        Private Sub _WindowToCenter_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles _WindowToCenter.SizeChanged

            If _WindowToCenter Is Nothing Then Return

            With _WindowToCenter

                Dim e1 = _ElementToCenterOver
                If e1 Is Nothing Then e1 = .Owner


                If e1 Is Nothing Then
                    If e.PreviousSize = e.NewSize Then
                        Exit Sub
                    End If

                    'Center on screen instead
                    Dim workingWidth = SystemParameters.PrimaryScreenWidth
                    Dim workingHeight = SystemParameters.PrimaryScreenHeight

                    .Left = Math.Max(0, ((workingWidth - e.NewSize.Width) / 2))
                    .Top = Math.Max(0, ((workingHeight - e.NewSize.Height) / 2))

                Else
                    CenterOverElement(_WindowToCenter, e1)
                End If

            End With

        End Sub

        ''' <summary>
        ''' Private, so every instance must be built with a window and an element.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Sub New(windowToCenter As Window, elementToCenterOver As FrameworkElement)

            _WindowToCenter = windowToCenter
            _ElementToCenterOver = elementToCenterOver

            ' Manual startup location stops WPF's own CenterOwner placement from overriding the
            ' recentering. When the element is the owner, the existing startup location is kept.
            If _WindowToCenter IsNot Nothing AndAlso _ElementToCenterOver IsNot Nothing AndAlso _WindowToCenter.Owner IsNot elementToCenterOver Then
                windowToCenter.WindowStartupLocation = WindowStartupLocation.Manual
            End If

        End Sub

        'IDisposable
        Protected Overridable Overloads Sub Dispose(disposing As Boolean)
            ' Setting the WithEvents field to Nothing detaches the SizeChanged handler, so
            ' recentering stops after Dispose.
            If Not Me.disposedValue Then
                If disposing Then
                    _WindowToCenter = Nothing
                    _ElementToCenterOver = Nothing
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private disposedValue As Boolean ' To detect redundant calls
    End Class

    ''' <summary>
    ''' Declarations of the 32-bit user32 GetWindowLong and SetWindowLong entry points used by the
    ''' style helpers.
    ''' </summary>
    Private Class NativeMethods

        <DllImport("user32.dll")>
        Public Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
        End Function

        <DllImport("user32.dll")>
        Public Shared Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
        End Function

    End Class

    ''' <summary>
    ''' Copies the items into a new collection, so later changes to the source are not reflected in
    ''' it.
    ''' </summary>
    Public Function ToObservable(Of T)(items As IEnumerable(Of T)) As Objectmodel.ObservableCollection(Of T)

        If items Is Nothing Then
            'Make sure wew don't lose the reference if null (e.g. in some desginers, intellisense) 
            Return Nothing
        End If
        Return New Objectmodel.ObservableCollection(Of T)(items)
    End Function

    ''' <summary>
    ''' VB overload resolution picks this overload for List arguments, and it behaves the same as
    ''' the IEnumerable one.
    ''' </summary>
    Public Function ToObservable(Of T)(items As List(Of T)) As Objectmodel.ObservableCollection(Of T)

        If items Is Nothing Then
            'Make sure wew don't lose the reference if null (e.g. in some desginers, intellisense)
            Return Nothing
        End If
        Return New Objectmodel.ObservableCollection(Of T)(items)
    End Function
End Module
