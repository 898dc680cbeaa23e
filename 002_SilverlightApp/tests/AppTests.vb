Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Browser
Imports System.Windows.Controls
Imports Xunit

' Starts a real App the way the plug-in does: it creates App, then starts it.
Public Class AppTests
    Implements IDisposable

    ''' <summary>
    ''' Saved when the test instance is made, so Dispose can restore the thread's UI culture and the
    ''' console writer that the tests change.
    ''' </summary>
    Private ReadOnly culture As CultureInfo = Thread.CurrentThread.CurrentUICulture
    Private ReadOnly standardOutput As TextWriter = Console.Out
    ''' <summary>
    ''' Collects console output during a test; script text passed to HtmlPage.Window.Eval is printed
    ''' to the console, so it ends up here.
    ''' </summary>
    Private ReadOnly output As New StringWriter()

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test starts with an empty output.
    ''' </summary>
    Public Sub New()
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentUICulture = culture
        Console.SetOut(standardOutput)
    End Sub

    Private Shared Function Start(cultureValue As String) As App
        ' HtmlPage.Document is shared across tests, so old keys are cleared first; Nothing leaves
        ' the culture key out, which differs from setting it to an empty value.
        HtmlPage.Document.QueryString.Clear()
        If cultureValue IsNot Nothing Then HtmlPage.Document.QueryString("culture") = cultureValue
        Dim app As New App()
        app.Start()
        Return app
    End Function

    <Fact>
    Public Sub CultureFromQueryStringIsSetAndMainPageShown()
        Dim page = Assert.IsType(Of MainPage)(Start("fr-FR").RootVisual)
        Assert.Equal("fr-FR", CultureInfo.CurrentUICulture.Name)
        Assert.NotNull(page.LayoutRoot)
    End Sub

    <Fact>
    Public Sub NoKeyEmptyValueOrUnknownNameKeepsTheCulture()
        For Each cultureValue In {Nothing, "", "xx-nonsense"}
            ' Reset on each pass, so a change left by an earlier case cannot hide one made by the
            ' next.
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
            Assert.IsType(Of MainPage)(Start(cultureValue).RootVisual)
            Assert.Equal("de-DE", CultureInfo.CurrentUICulture.Name)
        Next
    End Sub

    <Fact>
    Public Sub MainPageShowsButtonTextFromResources()
        Dim page As MainPage = Start(Nothing).RootVisual
        Assert.Equal(Of Object)("Click me", DirectCast(page.LayoutRoot.Children.Single(), Button).Content)
    End Sub

    <Fact>
    Public Sub ExceptionInStartupIsHandedToThePageAsScriptError()
        Dim app As New App()
        ' The handler throws inside Startup; Start catches it and raises UnhandledException, and
        ' it rethrows unless the exception is marked handled.
        AddHandler app.Startup, Sub() Throw New InvalidOperationException("a ""quoted"" word")
        app.Start()
        Assert.Single(Regex.Matches(output.ToString(), "throw new Error"))
        ' Embedded double quotes must come out as apostrophes, so a "quoted" word becomes a
        ' 'quoted' word, followed by three spaces and the stack trace.
        Assert.StartsWith("throw new Error(""Unhandled Error in Silverlight Application a 'quoted' word   at ", output.ToString())
    End Sub
End Class
