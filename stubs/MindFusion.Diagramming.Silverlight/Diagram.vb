' A small working replacement of the diagramming control, with only the members that src/ calls. It keeps the
' items and their geometry and draws nothing; text is measured plainly, each character 6 wide and a line 14 high.
Imports System.Windows

Namespace MindFusion.Diagramming.Silverlight
    Public Enum LinkCrossings
        Straight
        Arcs
    End Enum

    Public Enum LinkStyle
        Polyline
        Bezier
        Cascading
    End Enum

    Public Class Diagram
        Inherits FrameworkElement
        Public ReadOnly Property Factory As New Factory With {.diagram = Me}
        Public ReadOnly Property Nodes As New List(Of DiagramNode)
        Public ReadOnly Property Links As New List(Of DiagramLink)
        Public Property LinkCrossings As LinkCrossings
        Public Property LinkRouter As GridRouter
        Public Property Bounds As Rect
        ' A percentage of the diagram's size.
        Public Property ZoomFactor As Double = 100

        Public ReadOnly Property Items As IEnumerable(Of DiagramItem)
            Get
                Return Nodes.Cast(Of DiagramItem).Concat(Links)
            End Get
        End Property

        Public Sub RouteAllLinks()
            Links.ForEach(AddressOf LinkRouter.RouteLink)
        End Sub

        ' Bounds becomes the box around all nodes and link points, grown by margin on each side.
        Public Sub ResizeToFitItems(margin As Double)
            Dim points = Nodes.SelectMany(Function(n) {New Point(n.Bounds.Left, n.Bounds.Top), New Point(n.Bounds.Right, n.Bounds.Bottom)}).
                Concat(Links.SelectMany(Function(l) l.ControlPoints)).ToList()
            Dim left = points.Min(Function(p) p.X) - margin, top = points.Min(Function(p) p.Y) - margin
            Bounds = New Rect(left, top, points.Max(Function(p) p.X) + margin - left, points.Max(Function(p) p.Y) + margin - top)
        End Sub
    End Class

    Public Class Factory
        Friend diagram As Diagram

        Public Function CreateShapeNode(x As Double, y As Double, width As Double, height As Double, shape As Shape) As ShapeNode
            Dim node = New ShapeNode With {.Bounds = New Rect(x, y, width, height), .Shape = shape}
            diagram.Nodes.Add(node)
            Return node
        End Function

        Public Function CreateDiagramLink(origin As DiagramNode, destination As DiagramNode) As DiagramLink
            Dim link = New DiagramLink With {.Origin = origin, .Destination = destination}
            link.Follow(LinkStyle.Polyline)
            diagram.Links.Add(link)
            origin.links.Add(link)
            If destination IsNot origin Then destination.links.Add(link)
            Return link
        End Function
    End Class

    Public Class DiagramItem
        Inherits UIElement
    End Class

    Public Class DiagramNode
        Inherits DiagramItem
        Friend ReadOnly links As New List(Of DiagramLink)
        Public Property Bounds As Rect
        Public ReadOnly Property LayoutTraits As New Dictionary(Of Object, Object)

        Public ReadOnly Property Width As Double
            Get
                Return Bounds.Width
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Bounds.Height
            End Get
        End Property

        ' The links that start or end here.
        Public Function GetAllLinks() As List(Of DiagramLink)
            Return links.ToList()
        End Function
    End Class

    Public Class ShapeNode
        Inherits DiagramNode
        Public Property Shape As Shape
        Public Property Text As String
        Public Property TextWrapping As TextWrapping

        ' Wrapped text keeps the width and takes the lines it needs; else it takes one line.
        Public Sub ResizeToFitText()
            If TextWrapping = TextWrapping.Wrap Then
                Bounds = New Rect(Bounds.Left, Bounds.Top, Width, Math.Ceiling(Text.Length * 6 / (Width - 8)) * 14 + 8)
            Else
                Bounds = New Rect(Bounds.Left, Bounds.Top, Text.Length * 6 + 8, 22)
            End If
        End Sub
    End Class

    Public Class Shape
        Public Property Id As String
    End Class

    Public Class Shapes
        Public Shared ReadOnly Property Start As New Shape With {.Id = "Start"}
        Public Shared ReadOnly Property Process As New Shape With {.Id = "Process"}
        Public Shared ReadOnly Property Terminator As New Shape With {.Id = "Terminator"}
        Public Shared ReadOnly Property Decision As New Shape With {.Id = "Decision"}
    End Class

    Public Class DiagramLink
        Inherits DiagramItem
        Public Property Origin As DiagramNode
        Public Property Destination As DiagramNode
        Public Property Style As LinkStyle
        Public Property ControlPoints As List(Of Point)

        ' Runs the link in the given style from its origin's center to its destination's.
        Friend Sub Follow(style As LinkStyle)
            Me.Style = style
            ControlPoints = {Origin, Destination}.Select(Function(n) New Point(n.Bounds.Left + n.Width / 2, n.Bounds.Top + n.Height / 2)).ToList()
            UpdateFromPoints()
        End Sub

        ' A cascading link keeps its first and last points and runs between them in horizontal and vertical
        ' segments: vertically first when it leaves its origin's top or bottom, else horizontally first.
        Public Sub UpdateFromPoints()
            If Style <> LinkStyle.Cascading Then Return
            Dim a = ControlPoints(0), b = ControlPoints.Last()
            If a.Y = Origin.Bounds.Top OrElse a.Y = Origin.Bounds.Bottom Then
                ControlPoints = {a, New Point(a.X, (a.Y + b.Y) / 2), New Point(b.X, (a.Y + b.Y) / 2), b}.ToList()
            Else
                ControlPoints = {a, New Point((a.X + b.X) / 2, a.Y), New Point((a.X + b.X) / 2, b.Y), b}.ToList()
            End If
        End Sub
    End Class

    Public Class GridRouter
        ' Routes the link in horizontal and vertical segments, keeping its first and last points.
        Public Sub RouteLink(link As DiagramLink)
            link.Style = LinkStyle.Cascading
            link.UpdateFromPoints()
        End Sub
    End Class
End Namespace
