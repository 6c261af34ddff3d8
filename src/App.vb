''' <summary>
''' Makes a new MainPage the root visual when the application starts.
''' </summary>
Public Class App
    Inherits System.Windows.Application

    Private Sub Application_Startup() Handles Me.Startup
        RootVisual = New MainPage()
    End Sub
End Class
