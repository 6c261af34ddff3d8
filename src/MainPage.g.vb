' The part that Silverlight's build generates from MainPage.xaml.
Imports System.Windows
Imports System.Windows.Controls
Imports MindFusion.Diagramming.Silverlight

Partial Public Class MainPage
    Friend LayoutRoot As Grid
    Friend scrollViewer As ScrollViewer
    Friend diagram As Diagram

    Public Sub InitializeComponent()
        Application.LoadComponent(Me, New Uri("/VbnetTest;component/MainPage.xaml", UriKind.Relative))
        LayoutRoot = CType(FindName("LayoutRoot"), Grid)
        scrollViewer = CType(FindName("scrollViewer"), ScrollViewer)
        diagram = CType(FindName("diagram"), Diagram)
    End Sub
End Class
