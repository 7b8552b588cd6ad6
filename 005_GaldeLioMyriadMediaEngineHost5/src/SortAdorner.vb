' Draws a small black triangle near the right edge of the adorned element. It points up for
' ascending and down for descending. The direction is fixed when the adorner is constructed.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.ComponentModel

Public Class SortAdorner
    Inherits Adorner

    ''' <summary>
    ''' Both triangles are 7 units wide and 4 high.
    ''' </summary>
    Private Shared ReadOnly ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")
    Private Shared ReadOnly descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

    Public Sub New(element As UIElement, dir As ListSortDirection)
        MyBase.New(element)
        Direction = dir
    End Sub

    Private m_Direction As ListSortDirection
    Public Property Direction() As ListSortDirection
        Get
            Return m_Direction
        End Get
        Private Set(ByVal value As ListSortDirection)
            m_Direction = value
        End Set
    End Property

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        ' Elements narrower than 20 get no triangle.
        If AdornedElement.RenderSize.Width < 20 Then
            Exit Sub
        End If
        ' For example, a 100 by 25 element places the triangle at (85, 10), spanning x 85 to 92
        ' and y 10 to 14.
        Dim transform As New TranslateTransform(AdornedElement.RenderSize.Width - 15, (AdornedElement.RenderSize.Height - 5) / 2)
        drawingContext.PushTransform(transform)

        Dim currentGeometry As Geometry = ascGeometry
        If Direction = ListSortDirection.Descending Then
            currentGeometry = descGeometry
        End If
        drawingContext.DrawGeometry(Brushes.Black, Nothing, currentGeometry)

        drawingContext.Pop()
    End Sub
End Class
