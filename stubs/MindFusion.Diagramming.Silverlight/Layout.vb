' The stand-in's layouts: each places the nodes by a plain rule from the links and its settings, with none of a
' real layout engine's refinements, and each link then follows its nodes.
Imports System.Windows
Imports MindFusion.Layout

Namespace MindFusion.Layout
    Public Enum HierarchicalLayoutTraits
        Level
    End Enum

    Public Enum LayeredLayoutLinkType
        Straight
        Bezier
    End Enum
End Namespace

Namespace MindFusion.Diagramming.Silverlight.Layout
    Friend Module Rows
        ' Each node's depth along the links from root, or from the nodes that no link enters; 0 where none reaches.
        Function Depths(diagram As Diagram, Optional root As DiagramNode = Nothing) As Dictionary(Of DiagramNode, Integer)
            Dim depth = diagram.Nodes.ToDictionary(Function(n) n, Function(n) 0)
            Dim queue = New Queue(Of DiagramNode)(If(root Is Nothing, diagram.Nodes.Where(Function(n) n.GetAllLinks().All(Function(l) l.Destination IsNot n)), {root}))
            Dim reached = New HashSet(Of DiagramNode)(queue)
            While queue.Count > 0
                Dim node = queue.Dequeue()
                For Each link In node.GetAllLinks()
                    If link.Origin Is node AndAlso reached.Add(link.Destination) Then
                        depth(link.Destination) = depth(node) + 1
                        queue.Enqueue(link.Destination)
                    End If
                Next
            End While
            Return depth
        End Function

        ' Puts the nodes in rows 40 apart, top-down by level and left to right in the diagram's order, gap apart.
        Sub Arrange(diagram As Diagram, level As Func(Of DiagramNode, Integer), gap As Double, style As LinkStyle)
            Dim top = 0.0
            For Each row In diagram.Nodes.GroupBy(level).OrderBy(Function(r) r.Key)
                Dim left = 0.0
                For Each node In row
                    node.Bounds = New Rect(left, top, node.Width, node.Height)
                    left += node.Width + gap
                Next
                top += row.Max(Function(n) n.Height) + 40
            Next
            diagram.Links.ForEach(Sub(l) l.Follow(style))
        End Sub
    End Module

    Public Class HierarchicalLayout
        Public Sub Arrange(diagram As Diagram)
            Rows.Arrange(diagram, Function(n) n.LayoutTraits(HierarchicalLayoutTraits.Level), 20, LinkStyle.Polyline)
        End Sub
    End Class

    Public Class OrthogonalLayout
        Public Property Padding As Double

        ' A square grid in the diagram's order, each cell as large as the largest node and Padding apart.
        Public Sub Arrange(diagram As Diagram)
            Dim columns = CInt(Math.Ceiling(Math.Sqrt(diagram.Nodes.Count)))
            Dim width = diagram.Nodes.Max(Function(n) n.Width) + Padding, height = diagram.Nodes.Max(Function(n) n.Height) + Padding
            For i = 0 To diagram.Nodes.Count - 1
                Dim node = diagram.Nodes(i)
                node.Bounds = New Rect((i Mod columns) * width, (i \ columns) * height, node.Width, node.Height)
            Next
            diagram.Links.ForEach(Sub(l) l.Follow(LinkStyle.Cascading))
        End Sub
    End Class

    Public Class TreeLayout
        Public Property Root As DiagramNode

        Public Sub Arrange(diagram As Diagram)
            Dim depth = Depths(diagram, Root)
            Rows.Arrange(diagram, Function(n) depth(n), 20, LinkStyle.Polyline)
        End Sub
    End Class

    ' Without a Root, it runs top-down from the nodes that no link enters, such as the flow's start.
    Public Class FlowchartLayout
        Inherits TreeLayout
    End Class

    Public Class LayeredLayout
        Public Property StraightenLongLinks As Boolean
        Public Property NodeDistance As Double = 20
        Public Property LinkType As LayeredLayoutLinkType

        ' A Bezier link bends between its layers, unless StraightenLongLinks keeps one that spans several straight.
        Public Sub Arrange(diagram As Diagram)
            Dim layer = Depths(diagram)
            Dim bezier = LinkType = LayeredLayoutLinkType.Bezier
            Rows.Arrange(diagram, Function(n) layer(n), NodeDistance, If(bezier, LinkStyle.Bezier, LinkStyle.Polyline))
            If Not bezier Then Return
            For Each link In diagram.Links
                Dim a = link.ControlPoints(0), b = link.ControlPoints(1), middle = (a.Y + b.Y) / 2
                Dim straight = StraightenLongLinks AndAlso Math.Abs(layer(link.Destination) - layer(link.Origin)) > 1
                link.ControlPoints.InsertRange(1, If(straight, {a, b}, {New Point(a.X, middle), New Point(b.X, middle)}))
            Next
        End Sub
    End Class
End Namespace
