Partial Public Class App
    ' What Silverlight's build generates from App.xaml.
    Public Sub InitializeComponent()
        System.Windows.Application.LoadComponent(Me, New Uri("/SilverlightApp;component/App.xaml", UriKind.Relative))
    End Sub
End Class
