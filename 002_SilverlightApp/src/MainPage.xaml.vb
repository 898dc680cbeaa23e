' Hosts the XAML-defined page that App sets as its root visual.
Imports System.Windows.Controls

Partial Public Class MainPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
