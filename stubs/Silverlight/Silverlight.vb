' Stand-in for the Silverlight runtime: the types and members that SilverlightApp calls.
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Portable.Xaml
Imports Portable.Xaml.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/winfx/2006/xaml/presentation", "System.Windows")>
<Assembly: XmlnsDefinition("http://schemas.microsoft.com/winfx/2006/xaml/presentation", "System.Windows.Controls")>

Namespace System.Windows
    Public Class Application
        Public Shared Property Current As Application
        Public Property RootVisual As FrameworkElement
        Public ReadOnly Property Resources As New Dictionary(Of Object, Object)
        Public Event Startup As EventHandler(Of StartupEventArgs)
        Public Event [Exit] As EventHandler
        Public Event UnhandledException As EventHandler(Of ApplicationUnhandledExceptionEventArgs)

        Public Sub New()
            Current = Me
        End Sub

        ' Loads the XAML embedded in the component's assembly under the name after ";component/".
        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            Dim assembly = component.GetType().Assembly
            Using stream = assembly.GetManifestResourceStream(resourceLocator.OriginalString.Split(";component/")(1))
                Dim reader As New XamlXmlReader(stream, New XamlXmlReaderSettings With {.LocalAssembly = assembly})
                XamlServices.Transform(reader, New XamlObjectWriter(reader.SchemaContext,
                    New XamlObjectWriterSettings With {.RootObjectInstance = component, .ExternalNameScope = TryCast(component, INameScope), .RegisterNamesOnExternalNamescope = True}))
            End Using
        End Sub

        ' The plug-in's part: raises Startup, then runs the work queued on the dispatcher.
        Public Sub Start()
            Try
                RaiseEvent Startup(Me, New StartupEventArgs())
            Catch ex As Exception
                OnUnhandledException(ex)
            End Try
            Dim queue = Deployment.Current.Dispatcher.Queue
            While queue.Count > 0
                Try
                    queue.Dequeue()()
                Catch ex As TargetInvocationException
                    OnUnhandledException(ex.InnerException)
                End Try
            End While
        End Sub

        Private Sub OnUnhandledException(ex As Exception)
            Dim e As New ApplicationUnhandledExceptionEventArgs With {.ExceptionObject = ex}
            RaiseEvent UnhandledException(Me, e)
            If Not e.Handled Then ExceptionDispatchInfo.Throw(ex)
        End Sub
    End Class

    Public Class StartupEventArgs
        Inherits EventArgs
    End Class

    Public Class ApplicationUnhandledExceptionEventArgs
        Inherits EventArgs
        Public Property ExceptionObject As Exception
        Public Property Handled As Boolean
    End Class

    Public Class Deployment
        Public Shared ReadOnly Property Current As New Deployment
        Public ReadOnly Property Dispatcher As New Dispatcher
    End Class

    Public Class Dispatcher
        Friend ReadOnly Queue As New Queue(Of Action)

        ''' <summary>
        ''' Unlike Silverlight, whose BeginInvoke returns a DispatcherOperation and runs the call on
        ''' the UI thread, this returns nothing, and the call runs only when Application.Start
        ''' drains the queue.
        ''' </summary>
        Public Sub BeginInvoke(d As [Delegate], ParamArray args As Object())
            Queue.Enqueue(Sub() d.DynamicInvoke(args))
        End Sub
    End Class

    ' Gives the resource under its key in the application's Resources.
    Public Class StaticResource
        Inherits MarkupExtension
        Private ReadOnly key As Object

        Public Sub New(key As Object)
            Me.key = key
        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            ' Only the application's Resources are searched, whereas Silverlight also looks in the
            ' resources of enclosing elements; a missing key throws KeyNotFoundException from the
            ' dictionary.
            Return Application.Current.Resources(key)
        End Function
    End Class

    ' Gives the value at its dotted path from its Source, read once when the XAML loads.
    Public Class Binding
        Inherits MarkupExtension
        Private ReadOnly path As String
        Public Property Source As Object

        Public Sub New(path As String)
            Me.path = path
        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Dim value = Source
            For Each name In path.Split("."c)
                value = CallByName(value, name, CallType.Get)
            Next
            Return value
        End Function
    End Class

    Public Class FrameworkElement
        Implements INameScope
        Private ReadOnly names As New Dictionary(Of String, Object)

        Public Function FindName(name As String) As Object Implements INameScope.FindName
            Return If(names.ContainsKey(name), names(name), Nothing)
        End Function

        Public Sub RegisterName(name As String, scopedElement As Object) Implements INameScope.RegisterName
            names(name) = scopedElement
            scopedElement.Name = name
        End Sub

        Public Sub UnregisterName(name As String) Implements INameScope.UnregisterName
            names.Remove(name)
        End Sub

        Public Property Name As String
    End Class
End Namespace

Namespace System.Windows.Controls
    <ContentProperty("Content")>
    Public Class UserControl
        Inherits FrameworkElement
        Public Property Content As Object
    End Class

    <ContentProperty("Children")>
    Public Class StackPanel
        Inherits FrameworkElement
        Public ReadOnly Property Children As New List(Of FrameworkElement)
    End Class

    <ContentProperty("Content")>
    Public Class Button
        Inherits FrameworkElement
        Public Property Content As Object
    End Class
End Namespace

Namespace System.Windows.Browser
    Public Class HtmlPage
        Public Shared ReadOnly Property Document As New HtmlDocument
        Public Shared ReadOnly Property Window As New HtmlWindow
    End Class

    Public Class HtmlDocument
        ''' <summary>
        ''' Starts empty and is filled by callers, whereas Silverlight reads it from the hosting
        ''' page's address.
        ''' </summary>
        Public ReadOnly Property QueryString As New Dictionary(Of String, String)
    End Class

    Public Class HtmlWindow
        ' No script engine: the script is printed.
        Public Function Eval(code As String) As Object
            Console.WriteLine(code)
            ' Silverlight's Eval returns the script's result; this always gives Nothing.
            Return Nothing
        End Function
    End Class
End Namespace
