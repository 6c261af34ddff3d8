' A stand-in of the Silverlight plug-in, and no more: it starts the app, raises Loaded on the page and prints the
' page as text; then each line typed that is a button's label clicks that button and prints the page again.
Imports System.Windows.Controls
Imports MindFusion.Diagramming.Silverlight
Imports VbnetTest

Public Module Host
    Sub Main()
        Dim page = Open()
        Print(page)
        Dim label = Console.ReadLine()
        While label IsNot Nothing
            Dim button = FindButton(page, label)
            If button Is Nothing Then
                Console.WriteLine($"There is no button {label}.")
            Else
                button.OnClick()
                Print(page)
            End If
            label = Console.ReadLine()
        End While
    End Sub

    Public Function Open() As MainPage
        Dim app = New App()
        app.OnStartup()
        Dim page As MainPage = app.RootVisual
        page.OnLoaded()
        Return page
    End Function

    ''' <summary>
    ''' Unlike the plug-in, which delivers a click to whatever button is under the mouse, this finds
    ''' a button only if its Content equals the typed label and it sits inside UserControl,
    ''' ScrollViewer or Panel content, searching depth first.
    ''' </summary>
    Public Function FindButton(element As Object, label As String) As Button
        If TypeOf element Is Button AndAlso label.Equals(element.Content) Then Return element
        If TypeOf element Is UserControl OrElse TypeOf element Is ScrollViewer Then Return FindButton(element.Content, label)
        If TypeOf element IsNot Panel Then Return Nothing
        Return CType(element, Panel).Children.Select(Function(c) FindButton(c, label)).FirstOrDefault(Function(b) b IsNot Nothing)
    End Function

    Private Sub Print(page As MainPage)
        Dim diagram As Diagram = page.FindName("diagram")
        For Each node As ShapeNode In diagram.Nodes
            Console.WriteLine($"{node.Shape.Id} ""{node.Text}"" at {Show(node.Bounds)}{If(node.Effect Is Nothing, "", " with shadow")}")
        Next
        For Each link In diagram.Links
            Dim origin As ShapeNode = link.Origin, destination As ShapeNode = link.Destination
            Dim points = link.ControlPoints.Select(Function(p) $"({p.X:0.#} {p.Y:0.#})")
            Console.WriteLine($"link ""{origin.Text}"" to ""{destination.Text}"" {link.Style} {String.Join(" ", points)}")
        Next
        Dim zoom = diagram.ZoomFactor / 100, bounds = diagram.Bounds
        Console.WriteLine($"diagram {Show(bounds)}, zoom {diagram.ZoomFactor}%, shown {bounds.Width * zoom:0.#} by {bounds.Height * zoom:0.#}, link crossings {diagram.LinkCrossings}")
    End Sub

    Private Function Show(r As System.Windows.Rect) As String
        Return $"({r.Left:0.#} {r.Top:0.#}) {r.Width:0.#} by {r.Height:0.#}"
    End Function
End Module
