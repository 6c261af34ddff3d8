' A plain stand-in of the Silverlight runtime, with only what src/ and MainPage.xaml use; it draws nothing, and
' the public OnStartup, OnLoaded and OnClick let the host raise those events as the plug-in does. LoadComponent
' reads the XAML for real, but passes over what is for looks or layout alone (Background, Grid.RowDefinitions).
Imports System.Windows.Media
Imports System.Windows.Media.Effects

Namespace System.Windows
    Public Delegate Sub RoutedEventHandler(sender As Object, e As RoutedEventArgs)

    Public Class RoutedEventArgs
        Inherits EventArgs
    End Class

    Public Enum TextWrapping
        NoWrap
        Wrap
    End Enum

    Public Structure Point
        Public X, Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Rect
        Public ReadOnly Left, Top, Width, Height, Right, Bottom As Double

        ''' <summary>
        ''' Unlike Silverlight's Rect, which throws ArgumentException for a negative width or
        ''' height, this constructor accepts any values.
        ''' </summary>
        Public Sub New(left As Double, top As Double, width As Double, height As Double)
            Me.Left = left
            Me.Top = top
            Me.Width = width
            Me.Height = height
            Right = left + width
            Bottom = top + height
        End Sub
    End Structure

    Public Class UIElement
        Public Property Effect As Effect
    End Class

    Public Class FrameworkElement
        Inherits UIElement
        Friend ReadOnly Names As New Dictionary(Of String, Object)
        Public Property Name As String
        Public Event Loaded As RoutedEventHandler

        Public Sub OnLoaded()
            RaiseEvent Loaded(Me, New RoutedEventArgs())
        End Sub

        Public Function FindName(name As String) As Object
            Return Names.GetValueOrDefault(name)
        End Function
    End Class

    Public Class Application
        Public Property RootVisual As UIElement
        ''' <summary>
        ''' Startup is a plain EventHandler with empty arguments here, while Silverlight's Startup
        ''' event uses StartupEventHandler with StartupEventArgs.
        ''' </summary>
        Public Event Startup As EventHandler

        Public Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        ' Builds the component from the XAML that the locator names (/Assembly;component/File.xaml).
        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            Dim file = resourceLocator.OriginalString.Split(";component/")(1)
            Using stream = component.GetType().Assembly.GetManifestResourceStream(file)
                Build(XElement.Load(stream), component, component)
            End Using
        End Sub

        ' Sets the element's attributes on target, binds its events to the root's methods, adds its children.
        Private Shared Sub Build(element As XElement, target As Object, root As FrameworkElement)
            For Each attribute In element.Attributes().Where(Function(a) Not a.IsNamespaceDeclaration)
                Dim ev = target.GetType().GetEvent(attribute.Name.LocalName)
                Dim prop = target.GetType().GetProperty(attribute.Name.LocalName)
                If ev IsNot Nothing Then
                    ev.AddEventHandler(target, [Delegate].CreateDelegate(ev.EventHandlerType, root, attribute.Value))
                ElseIf prop IsNot Nothing Then
                    prop.SetValue(target, Convert.ChangeType(attribute.Value, prop.PropertyType))
                End If
            Next
            If target IsNot root AndAlso target.Name IsNot Nothing Then root.Names.Add(target.Name, target)

            For Each child In element.Elements().Where(Function(c) Not c.Name.LocalName.Contains("."))
                Dim ns = If(child.Name.NamespaceName.StartsWith("clr-namespace:"), child.Name.NamespaceName.Substring(14),
                            "System.Windows.Controls;assembly=Silverlight").Split(";assembly=")
                Dim created = Activator.CreateInstance(Type.GetType(ns(0) & "." & child.Name.LocalName & ", " & ns(1), True))
                Build(child, created, root)
                If TypeOf target Is Controls.Panel Then target.Children.Add(created) Else target.Content = created
            Next
        End Sub
    End Class
End Namespace

Namespace System.Windows.Controls
    Public Class UserControl
        Inherits FrameworkElement
        Public Property Content As UIElement
    End Class

    Public Class ScrollViewer
        Inherits FrameworkElement
        Public Property Content As Object
    End Class

    Public Class Button
        Inherits FrameworkElement
        Public Property Content As Object
        Public Event Click As RoutedEventHandler

        Public Sub OnClick()
            RaiseEvent Click(Me, New RoutedEventArgs())
        End Sub
    End Class

    Public Class Panel
        Inherits FrameworkElement
        Public ReadOnly Property Children As New List(Of UIElement)
    End Class

    Public Class Grid
        Inherits Panel
    End Class

    Public Class StackPanel
        Inherits Panel
    End Class
End Namespace

Namespace System.Windows.Media
    Public Structure Color
        Public A, R, G, B As Byte

        Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
            Return New Color With {.A = a, .R = r, .G = g, .B = b}
        End Function
    End Structure
End Namespace

Namespace System.Windows.Media.Effects
    Public Class Effect
    End Class

    ''' <summary>
    ''' These properties start at zero in this stub, unlike Silverlight, where an unset ShadowDepth
    ''' is 5, Direction 315 and Opacity 1.
    ''' </summary>
    Public Class DropShadowEffect
        Inherits Effect
        Public Property Color As Color
        Public Property ShadowDepth As Double
        Public Property Direction As Double
        Public Property Opacity As Double
    End Class
End Namespace
