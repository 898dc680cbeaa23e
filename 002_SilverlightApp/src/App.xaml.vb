' Reads an optional culture from the page query string at startup, applies it as the UI culture,
' then shows MainPage. Unhandled exceptions outside a debugger are marked handled and queued on
' the dispatcher, which later rethrows them as a JavaScript error in the host page.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Browser

Partial Public Class App
    Inherits Application

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Dim culture As String = Nothing
        ' A missing key or empty value leaves the UI culture unchanged.
        If (Not HtmlPage.Document.QueryString.TryGetValue("culture", culture)) Then
        ElseIf Not (culture = "") Then
            Try
                ' Set before MainPage is created so its text is resolved in this culture.
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(culture)
            Catch
                ' ignore cultures we don't have
            End Try
        End If

        Me.RootVisual = New MainPage()
    End Sub

    Private Sub Application_Exit(ByVal o As Object, ByVal e As EventArgs) Handles Me.Exit

    End Sub

    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException
        If Not System.Diagnostics.Debugger.IsAttached Then
            ' Display the exception information on the web page
            ' Note that this must be done asynchronously to avoid deadlocks
            e.Handled = True
            Deployment.Current.Dispatcher.BeginInvoke(New Action(Of ApplicationUnhandledExceptionEventArgs)(AddressOf ReportErrorToDOM), e)
        End If
    End Sub

    Private Sub ReportErrorToDOM(ByVal e As ApplicationUnhandledExceptionEventArgs)
        Try
            Dim [error] As String = e.ExceptionObject.Message + e.ExceptionObject.StackTrace
            ' Quotes become apostrophes and CRLF becomes \n so the text stays inside one
            ' double-quoted JavaScript string literal.
            [error] = [error].Replace(""""c, "'"c).Replace(ControlChars.Cr + ControlChars.Lf, "\n")
            HtmlPage.Window.Eval("throw new Error(""Unhandled Error in Silverlight Application " + [error] + """);")
        Catch
            ' use standard error box in Silverlight 3
        End Try
    End Sub
End Class
