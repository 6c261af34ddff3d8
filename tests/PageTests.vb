Imports System.Windows
Imports MindFusion.Diagramming.Silverlight
Imports MindFusion.Layout
Imports Xunit

' Each test opens the page and clicks its buttons as the host does.
Public Class PageTests
    ''' <summary>
    ''' xUnit builds a new PageTests for each test, so each test opens its own page, and changes
    ''' made by one test (such as the extra link in GetOtherEndGivesEitherEnd) never reach another.
    ''' </summary>
    Private ReadOnly page As VbnetTest.MainPage = Host.Open()
    Private ReadOnly diagram As Diagram = page.FindName("diagram")

    Private Function Node(text As String) As DiagramNode
        ' First throws when no node has the text, and the cast assumes every node is a ShapeNode;
        ' if two nodes share a text, the earlier one in diagram order is returned.
        Return diagram.Nodes.First(Function(n) CType(n, ShapeNode).Text = text)
    End Function

    Private Function Link(origin As String, destination As String) As DiagramLink
        ' Both ends are matched by identity and in order, so Link("A", "B") never finds a link
        ' that runs from B to A.
        Return diagram.Links.First(Function(l) l.Origin Is Node(origin) AndAlso l.Destination Is Node(destination))
    End Function

    Private Sub Click(label As String)
        Host.FindButton(page, label).OnClick()
    End Sub

    ' No two nodes overlap, the diagram fits them with a margin of 5, and links have the given style.
    Private Sub AssertPlaced(style As LinkStyle)
        For Each a In diagram.Nodes
            ' Every ordered pair of nodes is checked; because the comparison uses <=, edges may
            ' touch, but interiors may not overlap.
            Assert.All(diagram.Nodes.Where(Function(b) b IsNot a), Sub(b) Assert.True(a.Bounds.Right <= b.Bounds.Left OrElse
                b.Bounds.Right <= a.Bounds.Left OrElse a.Bounds.Bottom <= b.Bounds.Top OrElse b.Bounds.Bottom <= a.Bounds.Top))
        Next
        Dim left = diagram.Nodes.Min(Function(n) n.Bounds.Left), top = diagram.Nodes.Min(Function(n) n.Bounds.Top)
        ' The expected bounds are the nodes' box grown by 5 on each side, so nodes spanning (0 0)
        ' to (300 200) need Rect(-5, -5, 310, 210); the stub's ResizeToFitItems also counts link
        ' points, so this equality also needs every control point to lie inside the nodes' box.
        Assert.Equal(New Rect(left - 5, top - 5, diagram.Nodes.Max(Function(n) n.Bounds.Right) + 5 - (left - 5),
                              diagram.Nodes.Max(Function(n) n.Bounds.Bottom) + 5 - (top - 5)), diagram.Bounds)
        Assert.All(diagram.Links, Sub(l) Assert.Equal(style, l.Style))
        If style <> LinkStyle.Cascading Then Return
        ' Each control point is paired with the next, and every segment of a cascading link must
        ' be exactly horizontal or vertical.
        Assert.All(diagram.Links, Sub(l) Assert.All(l.ControlPoints.Zip(l.ControlPoints.Skip(1)), Sub(s) Assert.True(s.First.X = s.Second.X OrElse s.First.Y = s.Second.Y)))
    End Sub

    ' Start is in the top row, and every node below it is below a node that links to it.
    Private Sub AssertTopDownFromStart()
        Dim top = Node("Client Job Request").Bounds.Top
        Assert.Equal(diagram.Nodes.Min(Function(n) n.Bounds.Top), top)
        For Each n In diagram.Nodes.Where(Function(x) x.Bounds.Top > top)
            ' The node needs an incoming link whose origin ends strictly above this node's top, so
            ' a link from the same row or from below does not count.
            Assert.Contains(n.GetAllLinks(), Function(l) l.Destination Is n AndAlso l.Origin.Bounds.Bottom < n.Bounds.Top)
        Next
    End Sub

    <Fact>
    Public Sub OpensLaidOutShadowedFittedAndZoomed()
        Assert.Equal(30, diagram.Nodes.Count)
        Assert.Equal(39, diagram.Links.Count)
        ' The cast fails for any other Effect type, and an item with no Effect fails on
        ' ShadowDepth, so every node and link must carry a DropShadowEffect.
        Assert.All(diagram.Items, Sub(item) Assert.Equal(5, CType(item.Effect, Media.Effects.DropShadowEffect).ShadowDepth))
        AssertPlaced(LinkStyle.Cascading)
        Assert.Equal(75, diagram.ZoomFactor)
    End Sub

    <Fact>
    Public Sub HierarchicalPutsEachLevelInARowOfItsOwn()
        Click("Hierarchical")
        ' Single demands exactly one distinct Top per level, so all nodes of a level must share a
        ' row; the dictionary indexer throws for any node without a Level trait.
        Dim rows = diagram.Nodes.GroupBy(Function(n) n.LayoutTraits(HierarchicalLayoutTraits.Level)).OrderBy(Function(g) g.Key).
            Select(Function(g) g.Select(Function(n) n.Bounds.Top).Distinct().Single()).ToList()
        ' Taken in order of level, the rows' tops must already be ascending, so a higher level
        ' always sits lower on the page.
        Assert.Equal(rows.OrderBy(Function(top) top), rows)
        AssertPlaced(LinkStyle.Polyline)
    End Sub

    <Fact>
    Public Sub OrthogonalGivesBackTheOpeningArrangement()
        Dim opened = diagram.Nodes.Select(Function(n) n.Bounds).ToList()
        Click("Layered")
        Click("Orthogonal")
        ' Rect compares field by field, so every node must return to exactly its opening bounds;
        ' running Layered first means the nodes have really moved before Orthogonal runs.
        Assert.Equal(opened, diagram.Nodes.Select(Function(n) n.Bounds))
        AssertPlaced(LinkStyle.Cascading)
    End Sub

    <Fact>
    Public Sub LayeredSpacesNodesAndStraightensLongLinks()
        Click("Layered")
        AssertTopDownFromStart()
        For Each row In diagram.Nodes.GroupBy(Function(n) n.Bounds.Top).Select(Function(g) g.OrderBy(Function(n) n.Bounds.Left))
            ' A row is the set of nodes with the same Top, and neighbours within it, left to
            ' right, must be exactly 20 apart edge to edge.
            Assert.All(row.Zip(row.Skip(1)), Sub(pair) Assert.Equal(20, pair.Second.Bounds.Left - pair.First.Bounds.Right))
        Next
        Dim bent = Link("DO Job", "Develop Extract").ControlPoints, straight = Link("Counts Discrepancy analysis", "Develop Extract").ControlPoints
        Assert.NotEqual(bent(0), bent(1))
        ' In the stub's LayeredLayout, a straightened long link with ends a and b becomes a, a, b,
        ' b, so points 1 and 2 equal points 0 and 3.
        Assert.Equal({straight(0), straight(3)}, {straight(1), straight(2)})
        AssertPlaced(LinkStyle.Bezier)
    End Sub

    <Fact>
    Public Sub TreeGrowsFromStart()
        Click("Tree")
        AssertTopDownFromStart()
        ' The stub's TreeLayout leaves links as Polyline, so this check holds only if the page
        ' routes the links again after the layout.
        AssertPlaced(LinkStyle.Cascading)
    End Sub

    <Fact>
    Public Sub FlowchartRunsTopDownFromStart()
        Click("Flowchart")
        AssertTopDownFromStart()
        AssertPlaced(LinkStyle.Cascading)
    End Sub

    <Fact>
    Public Sub LevelsFollowTheFlowAcrossItsLoops()
        ' Single requires exactly one node with no links; its level is set to 7 first, so that a
        ' reset to 0 shows up.
        Dim unreached = diagram.Nodes.Single(Function(n) n.GetAllLinks().Count = 0)
        unreached.LayoutTraits(HierarchicalLayoutTraits.Level) = 7
        page.TestHierarchical()
        Assert.Equal(0, unreached.LayoutTraits(HierarchicalLayoutTraits.Level))
        Dim steps = {"Client Job Request", "Job Definition & Brief Summary", "Assess risk & Complexity", "PLAN Job", "EHS 4D Accept Brief Summary"}
        ' LayoutTraits stores Objects, hence the CInt; the last two steps are both expected at
        ' level 3.
        Assert.Equal({0, 1, 2, 3, 3}, steps.Select(Function(s) CInt(Node(s).LayoutTraits(HierarchicalLayoutTraits.Level))))
    End Sub

    <Fact>
    Public Sub GetOtherEndGivesEitherEnd()
        Dim l = Link("Client Job Request", "Job Definition & Brief Summary")
        Assert.Same(l.Destination, page.GetOtherEnd(l, l.Origin))
        Assert.Same(l.Origin, page.GetOtherEnd(l, l.Destination))
        ' For a self-loop both ends are the same node, so the other end is that node itself;
        ' CreateDiagramLink adds this link to this test's diagram only.
        Assert.Same(l.Origin, page.GetOtherEnd(diagram.Factory.CreateDiagramLink(l.Origin, l.Origin), l.Origin))
    End Sub

    <Fact>
    Public Sub RouteLinksAttachesEndsToFacingSides()
        Dim l = Link("Client Job Request", "Job Definition & Brief Summary")
        ' Each call overwrites both nodes' bounds, routes the links again and returns the link's
        ' first and last points.
        Dim routedEnds = Function(origin As Rect, destination As Rect)
                             l.Origin.Bounds = origin
                             l.Destination.Bounds = destination
                             page.RouteLinks()
                             Return {l.ControlPoints(0), l.ControlPoints.Last()}
                         End Function
        ' Nodes 60 wide have a center x of 30; when the nodes are stacked, the origin leaves from
        ' its bottom at y 40 and the destination is entered at its top at y 100.
        Assert.Equal({New Point(30, 40), New Point(30, 100)}, routedEnds(New Rect(0, 0, 60, 40), New Rect(0, 100, 60, 40)))
        ' Side by side, the link runs from the origin's right middle (60 20) to the destination's
        ' left middle (200 20); in the reversed case it attaches to the origin's left side and the
        ' destination's right side.
        Assert.Equal({New Point(60, 20), New Point(200, 20)}, routedEnds(New Rect(0, 0, 60, 40), New Rect(200, 0, 60, 40)))
        Assert.Equal({New Point(200, 20), New Point(60, 20)}, routedEnds(New Rect(200, 0, 60, 40), New Rect(0, 0, 60, 40)))
    End Sub
End Class
