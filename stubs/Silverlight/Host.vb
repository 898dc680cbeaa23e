' Stand-in for the Silverlight plug-in. Usage: Silverlight APP.dll [QUERY, such as culture=de-DE]
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Browser
Imports Portable.Xaml.Markup

''' <summary>
''' Runs an assembly's application with a query string, then prints its visual tree.
''' </summary>
Module Host
    Sub Main(args As String())
        Dim assembly = Reflection.Assembly.LoadFrom(Path.GetFullPath(args(0)))
        For Each pair In If(args.Length > 1, args(1).Split("&"c), {})
            Dim parts = pair.Split("="c, 2)
            HtmlPage.Document.QueryString(parts(0)) = If(parts.Length > 1, Uri.UnescapeDataString(parts(1)), "")
        Next
        ' Picks the first Application subclass, where Silverlight uses the manifest's entry point.
        Dim app As Application = Activator.CreateInstance(assembly.GetTypes().First(Function(t) t.IsSubclassOf(GetType(Application))))
        app.Start()
        Console.WriteLine("UI culture: " & CultureInfo.CurrentUICulture.Name)
        Show(app.RootVisual, "  ")
    End Sub

    ' One element a line, indented under its parent, with its type and x:Name; text is quoted.
    Private Sub Show(element As Object, indent As String)
        If element Is Nothing Then Return
        If Not TypeOf element Is FrameworkElement Then
            Console.WriteLine(indent & """" & element.ToString() & """")
            Return
        End If
        Console.WriteLine(indent & element.GetType().Name & " " & element.Name)
        Dim content = element.GetType().GetCustomAttribute(Of ContentPropertyAttribute)()
        Dim value = If(content Is Nothing, Nothing, element.GetType().GetProperty(content.Name).GetValue(element))
        For Each child In If(TypeOf value Is IList, value, {value})
            Show(child, indent & "  ")
        Next
    End Sub
End Module
