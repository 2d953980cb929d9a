' Builds a LinearGradientBrush from a Color in one of three gradient styles, chosen by the binding
' parameter, and caches the result. Each style has its own shared dictionary keyed by colour, so
' every binding in any instance that asks for the same colour and style gets the same brush
' object. Every style blends the colour with darker copies of it, and only one-way conversion is
' supported.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ColorToGradientBrushValueConverter
    Implements Windows.Data.IValueConverter

    ''' <summary>
    ''' Shared by all instances. Brushes stored here are returned as they are, so a change to one
    ''' returned brush shows everywhere that colour and style is used.
    ''' </summary>
    Private Shared ReadOnly SimpleBrushCache As New Dictionary(Of Color, Brush)

    Private Shared ReadOnly CenterBrushCache As New Dictionary(Of Color, Brush)

    Private Shared ReadOnly CenterBumpBrushCache As New Dictionary(Of Color, Brush)

    Public Enum GradientType
        SimpleSweep = 1
        CenterHighlight = 2
        CenterBump = 3
    End Enum

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If value Is Nothing Then
            Return Nothing
        End If

        ' The parameter must be an actual GradientType value; a string such as "CenterBump" fails
        ' the TypeOf test and leaves the simple sweep.
        Dim gT = GradientType.SimpleSweep
        If TypeOf parameter Is GradientType Then
            gT = CType(parameter, GradientType)
        End If

        If TypeOf value Is Color Then

            Dim key As Color = CType(value, Color)

            Dim cachedBrushes As Dictionary(Of Color, Brush)
            Select Case gT
                Case GradientType.SimpleSweep
                    cachedBrushes = SimpleBrushCache
                Case GradientType.CenterHighlight
                    cachedBrushes = CenterBrushCache
                ' Any other enum value, including a number outside the three names, gets the
                ' centre-bump brush.
                Case Else
                    cachedBrushes = CenterBumpBrushCache
            End Select

            Dim brush As LinearGradientBrush = Nothing

            If Not cachedBrushes.TryGetValue(key, brush) Then

                brush = New LinearGradientBrush()

                With brush
                    ' Color.Multiply also scales alpha, so alpha is reset to fully opaque; the
                    ' dark stop is the colour at three-quarter strength.
                    Dim stopColor = Color.Multiply(key, 0.75)
                    stopColor.A = 255

                    Dim hilightStopColor As Color
                    ' Lows highlights

                    Select Case gT
                        Case GradientType.SimpleSweep
                            .StartPoint = New Point(0, 0)
                            .EndPoint = New Point(1, 1)
                            .GradientStops.Add(New GradientStop(key, 0))
                            .GradientStops.Add(New GradientStop(stopColor, 1))
                        Case GradientType.CenterHighlight
                            .StartPoint = New Point(0.5, 0)
                            .EndPoint = New Point(0.5, 1)
                            .GradientStops.Add(New GradientStop(stopColor, 0))
                            .GradientStops.Add(New GradientStop(key, 0.5))
                            .GradientStops.Add(New GradientStop(stopColor, 1))
                        Case Else
                            .StartPoint = New Point(0.5, 0)
                            .EndPoint = New Point(0.5, 1)
                            ' The bump is half strength at both edges, three-quarter strength at
                            ' offsets 0.1 and 0.9, and full colour at 0.5, so it is symmetric top
                            ' to bottom.
                            hilightStopColor = Color.Multiply(key, 0.5)
                            hilightStopColor.A = 255
                            .GradientStops.Add(New GradientStop(hilightStopColor, 0))
                            .GradientStops.Add(New GradientStop(stopColor, 0.1))
                            .GradientStops.Add(New GradientStop(key, 0.5))
                            .GradientStops.Add(New GradientStop(stopColor, 0.9))
                            .GradientStops.Add(New GradientStop(hilightStopColor, 1))
                    End Select

                End With
                cachedBrushes.Add(key, brush)

            End If

            Return brush

        Else
            ' Only Color values are accepted; a null value already returned Nothing above, and
            ' anything else throws.
            Throw New InvalidOperationException("Unsupported type [" & value.GetType().Name & "]")
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
