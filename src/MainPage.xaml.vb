' Draws a job-workflow flowchart when the control loads, then lets the user re-arrange the same
' nodes and links with different layout algorithms. The load handler builds every node through
' CreateNode and links them, including links that lead back to earlier steps and so form loops. It
' then gives every item one shared drop shadow and applies the orthogonal layout. Each Test method
' arranges the whole diagram and resizes it to fit. The tree and flowchart variants then re-anchor
' link ends with RouteLinks, while the hierarchical variant first numbers levels outward from the
' start node.
Imports MindFusion.Diagramming.Silverlight
Imports System.Collections.Generic
Imports MindFusion.Layout
Imports MindFusion.Diagramming.Silverlight.Layout
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects

Partial Public Class MainPage
    Inherits UserControl

    ''' <summary>
    ''' First node of the flow. It is assigned only in the load handler, and TestTree and
    ''' TestHierarchical read it, so they rely on that handler having run first.
    ''' </summary>
    Private start As ShapeNode
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Every node starts at the origin with a 60 by 40 size, so placement is left entirely to the
    ''' layout calls that follow.
    ''' </summary>
    Private Function CreateNode(ByVal shape As Shape, ByVal text As String) As ShapeNode

        Dim node As ShapeNode = diagram.Factory.CreateShapeNode(0, 0, 60, 40, shape)

        node.Text = text
        Return node
    End Function

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Node variables are kept locally only so the link calls below can refer to them. Only
        ' start outlives this handler.
        start = CreateNode(Shapes.Start, "Client Job Request")

        Dim jobDefinition = CreateNode(Shapes.Process, "Job Definition & Brief Summary")
        Dim assessRisk = CreateNode(Shapes.Process, "Assess risk & Complexity")
        Dim planJob = CreateNode(Shapes.Terminator, "PLAN Job")
        Dim acceptSummary = CreateNode(Shapes.Decision, "EHS 4D Accept Brief Summary")

        Dim clarifyDefinition = CreateNode(Shapes.Process, "Clarify/amend Job Definition")
        Dim createBrief = CreateNode(Shapes.Process, "Create detailed job brief")
        Dim submitBrief = CreateNode(Shapes.Process, "Submit Brief")
        Dim briefReview = CreateNode(Shapes.Process, "Brief QA & Content Review")
        Dim acceptBrief = CreateNode(Shapes.Decision, "EHS 4D Accept Brief")
        Dim reviseBrief = CreateNode(Shapes.Process, "Query/revise Brief")

        Dim doJob = CreateNode(Shapes.Terminator, "DO Job")
        Dim developExtract = CreateNode(Shapes.Process, "Develop Extract")

        Dim createTestplan = CreateNode(Shapes.Process, "Create Testplan")
        Dim unitTest = CreateNode(Shapes.Process, "Unit Test")

        Dim peerReview = CreateNode(Shapes.Process, "Peer Review")
        Dim businessReview = CreateNode(Shapes.Process, "Business Review")
        Dim managementReview = CreateNode(Shapes.Process, "Management Review")
        Dim externalVerification = CreateNode(Shapes.Process, "External Verification")

        Dim releaseCounts = CreateNode(Shapes.Terminator, "RELEASE COUNTS")
        Dim countsAccepted = CreateNode(Shapes.Decision, "Counts Accepted")
        Dim releaseExtract = CreateNode(Shapes.Terminator, "RELEASE EXTRACT")
        Dim deliverData = CreateNode(Shapes.Process, "Deliver data for execution")


        Dim releaseExtractStep = CreateNode(Shapes.Process, "RELEASE EXTRACT")

        Dim closeJob = CreateNode(Shapes.Terminator, "CLOSE JOB")
        Dim discrepancyAnalysis = CreateNode(Shapes.Decision, "Counts Discrepancy analysis")
        Dim raiseDefects = CreateNode(Shapes.Decision, "Raise Defects")
        Dim signOffDefects = CreateNode(Shapes.Decision, "Sign off Defects?")
        Dim defectKind = CreateNode(Shapes.Decision, "Brief or code Defect?")
        Dim changeRequest = CreateNode(Shapes.Decision, "Brief Change request")

        ' automatically size nodes to text
        start.TextWrapping = Windows.TextWrapping.Wrap
        ' Only the start node is fitted to its text. All the others keep the fixed size from
        ' CreateNode.
        start.ResizeToFitText()

        ' create simple links between them
        diagram.Factory.CreateDiagramLink(start, jobDefinition)
        diagram.Factory.CreateDiagramLink(jobDefinition, assessRisk)
        diagram.Factory.CreateDiagramLink(assessRisk, planJob)
        diagram.Factory.CreateDiagramLink(planJob, acceptSummary)
        ' The decision node has two outgoing links, and the one back to jobDefinition forms the
        ' first loop in the graph. reviseBrief back to createBrief and changeRequest back to
        ' assessRisk form further loops.
        diagram.Factory.CreateDiagramLink(acceptSummary, clarifyDefinition)
        diagram.Factory.CreateDiagramLink(clarifyDefinition, jobDefinition)

        diagram.Factory.CreateDiagramLink(acceptSummary, createBrief)

        diagram.Factory.CreateDiagramLink(createBrief, submitBrief)
        diagram.Factory.CreateDiagramLink(submitBrief, briefReview)
        diagram.Factory.CreateDiagramLink(briefReview, acceptBrief)
        diagram.Factory.CreateDiagramLink(acceptBrief, reviseBrief)
        diagram.Factory.CreateDiagramLink(reviseBrief, createBrief)


        diagram.Factory.CreateDiagramLink(acceptBrief, doJob)
        diagram.Factory.CreateDiagramLink(doJob, developExtract)
        diagram.Factory.CreateDiagramLink(developExtract, unitTest)
        diagram.Factory.CreateDiagramLink(unitTest, peerReview)
        ' doJob forks into two branches, extract-then-test and testplan. Both branches join again
        ' at peerReview.
        diagram.Factory.CreateDiagramLink(doJob, createTestplan)
        diagram.Factory.CreateDiagramLink(createTestplan, peerReview)
        diagram.Factory.CreateDiagramLink(peerReview, externalVerification)
        diagram.Factory.CreateDiagramLink(externalVerification, businessReview)
        diagram.Factory.CreateDiagramLink(externalVerification, managementReview)
        diagram.Factory.CreateDiagramLink(businessReview, managementReview)
        diagram.Factory.CreateDiagramLink(managementReview, releaseCounts)
        diagram.Factory.CreateDiagramLink(releaseCounts, countsAccepted)
        ' countsAccepted also links to releaseExtract further down, so it has two outgoing
        ' branches like the other decision nodes.
        diagram.Factory.CreateDiagramLink(countsAccepted, discrepancyAnalysis)
        diagram.Factory.CreateDiagramLink(discrepancyAnalysis, developExtract)
        diagram.Factory.CreateDiagramLink(discrepancyAnalysis, changeRequest)
        diagram.Factory.CreateDiagramLink(changeRequest, createBrief)
        diagram.Factory.CreateDiagramLink(changeRequest, assessRisk)
        diagram.Factory.CreateDiagramLink(businessReview, raiseDefects)
        diagram.Factory.CreateDiagramLink(raiseDefects, defectKind)
        diagram.Factory.CreateDiagramLink(defectKind, developExtract)
        diagram.Factory.CreateDiagramLink(defectKind, createBrief)
        diagram.Factory.CreateDiagramLink(defectKind, signOffDefects)
        diagram.Factory.CreateDiagramLink(raiseDefects, signOffDefects)
        diagram.Factory.CreateDiagramLink(signOffDefects, releaseCounts)
        diagram.Factory.CreateDiagramLink(countsAccepted, releaseExtract)
        diagram.Factory.CreateDiagramLink(releaseExtract, deliverData)
        diagram.Factory.CreateDiagramLink(deliverData, closeJob)

        ' Where two links cross, one is drawn with a small arc so the crossing can be told apart
        ' from a junction.
        diagram.LinkCrossings = MindFusion.Diagramming.Silverlight.LinkCrossings.Arcs

        ' The same effect object is assigned to every item. Its Direction of 320 degrees is
        ' measured counterclockwise from the positive x axis, which puts the shadow below and
        ' slightly to the right.
        Dim shadow = New DropShadowEffect()
        shadow.Color = Color.FromArgb(0, 0, 100, 100)
        shadow.ShadowDepth = 5
        shadow.Direction = 320
        shadow.Opacity = 0.5

        ' set a drop shadow to all items in the diagram
        For Each item As UIElement In diagram.Items

            ' Items include links as well as nodes, so links get the shadow too.
            item.Effect = shadow
        Next

        ' The orthogonal arrangement is the one shown on first load. The other layouts run only
        ' from the button handlers.
        TestOrthogonal()

        diagram.ResizeToFitItems(5)
        ' A 5-unit margin is kept around the items, and the view is shown at 75 percent zoom.
        diagram.ZoomFactor = 75
    End Sub

    Public Sub TestHierarchical()
        For Each node As DiagramNode In diagram.Nodes
            ' Every level is reset first. A node the search below does not reach then keeps 0
            ' instead of a level left over from an earlier run.
            node.LayoutTraits(HierarchicalLayoutTraits.Level) = 0
        Next

        ' create the level traits
        AssignLevelsFrom(start)

        ' create layout with default settings (work with levels)
        Dim layout = New HierarchicalLayout()

        ' arrange the diagram
        layout.Arrange(diagram)
        diagram.ResizeToFitItems(5)
    End Sub

    Public Sub TestOrthogonal()

        ' create layout with default settings
        Dim layout = New OrthogonalLayout()
        layout.Padding = 20
        layout.Arrange(diagram)

        diagram.ResizeToFitItems(5)
    End Sub

    Public Sub TestTree()
        ' create layout with default settings
        Dim layout = New TreeLayout()
        ' The tree is grown from the start node rather than from a root chosen by the layout.
        layout.Root = start
        layout.Arrange(diagram)

        ' route all links
        RouteLinks()
        diagram.ResizeToFitItems(5)
    End Sub

    Public Sub TestLayered()
        Dim layout = New LayeredLayout()
        ' Long links crossing several layers are straightened, nodes are kept 20 units apart, and
        ' links are drawn as Bezier curves.
        layout.StraightenLongLinks = True
        layout.NodeDistance = 20
        layout.LinkType = LayeredLayoutLinkType.Bezier

        layout.Arrange(diagram)
        diagram.ResizeToFitItems(5)
    End Sub

    Public Sub TestFlowchart()
        Dim layout = New FlowchartLayout()
        layout.Arrange(diagram)

        RouteLinks()
        diagram.ResizeToFitItems(5)
    End Sub

    ''' <summary>
    ''' Breadth-first search that uses GetAllLinks and GetOtherEnd, so link direction is ignored.
    ''' Each node's level is its shortest hop count from root. For example, start gets 0 and
    ''' jobDefinition gets 1. assessRisk and clarifyDefinition both get 2, even though
    ''' clarifyDefinition comes after acceptSummary in link order, and changeRequest gets 3 through
    ''' its link to assessRisk.
    ''' </summary>
    Public Sub AssignLevelsFrom(ByVal root As DiagramNode)
        ' used to detect cycles
        Dim marks = New Dictionary(Of DiagramNode, Boolean)()

        Dim queue = New Queue(Of DiagramNode)()

        queue.Enqueue(root)
        root.LayoutTraits(HierarchicalLayoutTraits.Level) = 0

        ' The root is marked before the loop, so the link from start to jobDefinition is not
        ' followed back to start.
        marks(root) = True
        While queue.Count > 0
            Dim node As DiagramNode = queue.Dequeue()
            ' assign levels to children
            For Each link As DiagramLink In node.GetAllLinks()
                Dim [next] As DiagramNode = GetOtherEnd(link, node)

                ' Nodes that were already reached are skipped. Without this check, the loops in
                ' the flow (for example clarifyDefinition back to jobDefinition) would keep the
                ' queue filling forever.
                If Not marks.ContainsKey([next]) Then
                    ' A child is always one level below the node it was first reached from.
                    ' Because the search is breadth-first, that is the smallest possible level.
                    [next].LayoutTraits(HierarchicalLayoutTraits.Level) = node.LayoutTraits(HierarchicalLayoutTraits.Level) + 1
                    queue.Enqueue([next])
                    marks([next]) = True
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Assumes node is one end of link. If it is not, the origin is returned. For a link from a
    ''' node to itself, that same node comes back.
    ''' </summary>
    Public Function GetOtherEnd(ByVal link As DiagramLink, ByVal node As DiagramNode) As DiagramNode
        If link.Origin Is node Then
            Return link.Destination
        Else
            Return link.Origin
        End If
    End Function

    ''' <summary>
    ''' Sets every link to the cascading style and pins both ends to the sides of its nodes that
    ''' face each other, then hands routing to a new grid router.
    ''' </summary>
    Public Sub RouteLinks()
        ' attach the link ends to the node sides facing each other
        For Each link As DiagramLink In diagram.Links
            link.Style = LinkStyle.Cascading

            ' if origin's bottom is above the destination's top side, attach to origin's bottom center and destination's top center
            If link.Origin.Bounds.Bottom < link.Destination.Bounds.Top Then
                link.ControlPoints(0) = GetBottomCenter(link.Origin)
                link.ControlPoints(link.ControlPoints.Count - 1) = GetTopCenter(link.Destination)
                link.UpdateFromPoints()
            Else

                ' if the origin's right is left of the destination's left, attach to origin's right center and destination's left center
                If link.Origin.Bounds.Right < link.Destination.Bounds.Left Then
                    link.ControlPoints(0) = GetRightCenter(link.Origin)
                    link.ControlPoints(link.ControlPoints.Count - 1) = GetLeftCenter(link.Destination)
                    link.UpdateFromPoints()
                Else
                    ' otherwise attach to origin's left center and destination's right center
                    link.ControlPoints(0) = GetLeftCenter(link.Origin)
                    link.ControlPoints(link.ControlPoints.Count - 1) = GetRightCenter(link.Destination)
                    link.UpdateFromPoints()
                End If
            End If
        Next


        ' A fresh router replaces any earlier one on every call, then all links in the diagram are
        ' routed again.
        diagram.LinkRouter = New GridRouter()
        diagram.RouteAllLinks()
    End Sub

    Public Function GetTopCenter(ByVal node As DiagramNode) As Point
        ' The x is the left edge plus half the width. For example, Left 10 and Width 60 give 40.
        ' The other three helpers work the same way, halving width or height.
        Return New Point(node.Bounds.Left + node.Width / 2, node.Bounds.Top)
    End Function

    Public Function GetBottomCenter(ByVal node As DiagramNode) As Point
        Return New Point(node.Bounds.Left + node.Width / 2, node.Bounds.Bottom)
    End Function

    Public Function GetLeftCenter(ByVal node As DiagramNode) As Point
        Return New Point(node.Bounds.Left, node.Bounds.Top + node.Height / 2)
    End Function

    Public Function GetRightCenter(ByVal node As DiagramNode) As Point
        Return New Point(node.Bounds.Right, node.Bounds.Top + node.Height / 2)
    End Function

    ''' <summary>
    ''' Each button handler re-arranges the current diagram in place. The handlers can run in any
    ''' order, because each layout call starts from wherever the nodes are at that moment.
    ''' </summary>
    Private Sub OnHierarchical(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TestHierarchical()
    End Sub

    Private Sub OnOrthogonal(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TestOrthogonal()
    End Sub

    Private Sub OnLayered(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TestLayered()
    End Sub

    Private Sub OnTree(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TestTree()
    End Sub

    Private Sub OnFlowchart(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TestFlowchart()
    End Sub
End Class
