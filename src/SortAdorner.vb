' Draws a small black triangle over an element to show sort direction: it points up for ascending
' and down for descending. The direction is fixed at construction.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class SortAdorner : Inherits Adorner

    Private m_Direction As ListSortDirection

    Public Property Direction As ListSortDirection
        Get
            Return m_Direction
        End Get
        Private Set(value As ListSortDirection)
            m_Direction = value
        End Set
    End Property

    Private Shared ReadOnly ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")
    Private Shared ReadOnly descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

    Public Sub New(element As UIElement, dir As ListSortDirection)
        MyBase.New(element)
        Me.Direction = dir
    End Sub

    Protected Overrides Sub OnRender(drawingContext As Media.DrawingContext)
        MyBase.OnRender(drawingContext)

        ' Elements narrower than 20 pixels get no arrow.
        If Me.AdornedElement.RenderSize.Width < 20 Then Return

        ' The 7-by-4 triangle sits 15 pixels in from the right edge and is roughly centred
        ' vertically; for a 25-pixel-high element its top is at 10.
        Dim transform As New TranslateTransform( _
            Me.AdornedElement.RenderSize.Width - 15, _
            (Me.AdornedElement.RenderSize.Height - 5) / 2)
        drawingContext.PushTransform(transform)

        Dim geometry As Geometry = ascGeometry
        If Me.Direction = ListSortDirection.Descending Then geometry = descGeometry
        drawingContext.DrawGeometry(Brushes.Black, Nothing, geometry)
        drawingContext.Pop()
    End Sub

End Class
