Partial Public Class MainPage
    Friend LayoutRoot As System.Windows.Controls.StackPanel

    ' What Silverlight's build generates from MainPage.xaml.
    Public Sub InitializeComponent()
        System.Windows.Application.LoadComponent(Me, New Uri("/SilverlightApp;component/MainPage.xaml", UriKind.Relative))
        Me.LayoutRoot = Me.FindName("LayoutRoot")
    End Sub
End Class
