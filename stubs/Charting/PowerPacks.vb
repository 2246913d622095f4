' Stand-in for the shapes of Microsoft.VisualBasic.PowerPacks (not to be had here): a container
' control that paints its rectangle shapes, with the members the forms' designer code sets.
Namespace Microsoft.VisualBasic.PowerPacks

    ''' <summary>
    ''' Only Transparent and Solid exist here; the library's FillStyle also has hatch patterns,
    ''' which this stub cannot express.
    ''' </summary>
    Public Enum FillStyle
        Transparent
        Solid
    End Enum

    ''' <summary>
    ''' Only None and Vertical exist here; the library also offers Horizontal and Central gradients.
    ''' </summary>
    Public Enum FillGradientStyle
        None
        Vertical
    End Enum

    Public MustInherit Class Shape
        Public Property Name As String = ""
        Public MustOverride Sub Draw(g As Graphics)
    End Class

    Public Class RectangleShape
        Inherits Shape
        Public Property Location As Point
        Public Property Size As Size
        Public Property BackColor As Color = Color.Transparent
        Public Property BorderColor As Color = Color.Black
        Public Property CornerRadius As Integer
        Public Property FillColor As Color = Color.Black
        Public Property FillGradientColor As Color = Color.White
        Public Property FillGradientStyle As FillGradientStyle
        Public Property FillStyle As FillStyle

        ''' <summary>BackColor under the fill; a solid fill in FillColor, or a gradient to
        ''' FillGradientColor when FillGradientStyle is set; then the border, corners rounded.</summary>
        Public Overrides Sub Draw(g As Graphics)
            Dim r As New Rectangle(Location, New Size(Size.Width - 1, Size.Height - 1))
            If r.Width <= 0 OrElse r.Height <= 0 Then Return
            Using path As GraphicsPath = Outline(r)
                Using b As New SolidBrush(BackColor)
                    g.FillPath(b, path)
                End Using
                If FillStyle = FillStyle.Solid Then
                    Dim fill As Brush
                    If FillGradientStyle = FillGradientStyle.Vertical Then
                        fill = New LinearGradientBrush(r, FillColor, FillGradientColor, LinearGradientMode.Vertical)
                    Else
                        fill = New SolidBrush(FillColor)
                    End If
                    g.FillPath(fill, path)
                    fill.Dispose()
                End If
                Using p As New Pen(BorderColor)
                    g.DrawPath(p, path)
                End Using
            End Using
        End Sub

        Private Function Outline(r As Rectangle) As GraphicsPath
            Dim path As New GraphicsPath()
            Dim d As Integer = Math.Min(2 * CornerRadius, Math.Min(r.Width, r.Height))
            If d <= 0 Then
                path.AddRectangle(r)
                Return path
            End If
            path.AddArc(r.X, r.Y, d, d, 180, 90)
            path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
            path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
            path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
            path.CloseFigure()
            Return path
        End Function
    End Class

    ''' <summary>A control behind its siblings that paints its shapes in order.</summary>
    Public Class ShapeContainer
        Inherits Control
        Public ReadOnly Property Shapes As New List(Of Shape)

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            For Each s As Shape In Shapes
                s.Draw(e.Graphics)
            Next
        End Sub
    End Class

End Namespace
