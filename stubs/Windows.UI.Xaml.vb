' Stand-in for Windows.UI.Xaml (UWP), which this machine doesn't have: the host that runs the UI thread,
' the XAML loader and a renderer that prints what the window shows to standard output.
Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports Windows.ApplicationModel
Imports Windows.ApplicationModel.Activation
Imports Windows.UI.Core

Namespace Windows.UI.Xaml

    Public Class Application
        Private Shared s_current As Application

        ''' <summary>
        ''' This event is never raised in this stub, so Suspending handlers don't run. UWP raises it
        ''' when the app is being suspended.
        ''' </summary>
        Public Event Suspending(sender As Object, e As SuspendingEventArgs)

        Public Sub New()
            s_current = Me
        End Sub

        Protected Overridable Sub OnLaunched(args As LaunchActivatedEventArgs)
        End Sub

        ''' <summary>
        ''' Runs the UI thread: its dispatcher, a SynchronizationContext that resumes awaits on it, and the app.
        ''' </summary>
        Public Shared Sub Start(callback As Action)
            SynchronizationContext.SetSynchronizationContext(New DispatcherContext)
            Trace.Listeners.Add(New ConsoleTraceListener(True))
            callback()
            s_current.OnLaunched(New LaunchActivatedEventArgs)
            CoreDispatcher.Main.Run()
        End Sub

        ''' <summary>
        ''' Builds the elements of an embedded .xaml under the component, fills its named fields and hooks its events.
        ''' </summary>
        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            Using stream = component.GetType.Assembly.GetManifestResourceStream(resourceLocator.AbsolutePath.TrimStart("/"c))
                Dim root = XElement.Load(stream)
                If TypeOf component Is UIElement Then Fill(CType(component, UIElement), root, component)
            End Using
        End Sub

        Private Shared Sub Fill(element As UIElement, markup As XElement, component As Object)
            Const flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            For Each attribute In markup.Attributes
                Dim prop = element.GetType.GetProperty(attribute.Name.LocalName)
                Dim evt = element.GetType.GetEvent(attribute.Name.LocalName)
                If attribute.Name = XName.Get("Name", "http://schemas.microsoft.com/winfx/2006/xaml") Then
                    element.XName = attribute.Value
                    component.GetType.GetField(attribute.Value, flags).SetValue(component, element)
                ElseIf attribute.Name.NamespaceName <> "" OrElse attribute.Value.StartsWith("{") Then
                    ' markup extensions and attached or designer attributes have no stand-in
                ElseIf prop IsNot Nothing AndAlso prop.PropertyType.IsEnum Then
                    prop.SetValue(element, [Enum].Parse(prop.PropertyType, attribute.Value))
                ElseIf prop IsNot Nothing AndAlso GetType(IConvertible).IsAssignableFrom(prop.PropertyType) Then
                    ' Only enum and IConvertible properties are set, so a Thickness value such as
                    ' Margin="10,0,0,0" is dropped. UWP's XAML parser converts it.
                    prop.SetValue(element, Convert.ChangeType(attribute.Value, prop.PropertyType, CultureInfo.InvariantCulture))
                ElseIf evt IsNot Nothing Then
                    evt.AddEventHandler(element, [Delegate].CreateDelegate(evt.EventHandlerType, component, attribute.Value))
                End If
            Next
            ' Property elements, whose names hold a dot, are skipped, and every other child
            ' becomes a part. UWP sets property elements and places content through the type's
            ' content property.
            For Each child In markup.Elements.Where(Function(e) Not e.Name.LocalName.Contains("."))
                Dim assembly = GetType(UIElement).Assembly
                ' Types are found by name only in Controls or Shapes, so any other element leaves
                ' type Nothing and makes CreateInstance throw. UWP resolves the element through
                ' its xmlns.
                Dim type = If(assembly.GetType("Windows.UI.Xaml.Controls." & child.Name.LocalName),
                              assembly.GetType("Windows.UI.Xaml.Shapes." & child.Name.LocalName))
                Dim part = CType(Activator.CreateInstance(type), UIElement)
                Fill(part, child, component)
                element.Parts.Add(part)
            Next
        End Sub

        Private Class DispatcherContext
            Inherits SynchronizationContext

            Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
                CoreDispatcher.Main.Post(Sub() d(state))
            End Sub
        End Class
    End Class

    Public NotInheritable Class Window
        Private c_content As UIElement

        Public Shared ReadOnly Property Current As New Window

        Public Property Content As UIElement
            Get
                Return c_content
            End Get
            Set(value As UIElement)
                c_content = value
                Screen.Invalidate()
            End Set
        End Property

        Public Sub Activate()
            Screen.Invalidate()
        End Sub
    End Class

    ''' <summary>
    ''' The renderer: after each change, prints the page's class name and what its visible elements show, then an
    ''' empty line.
    ''' </summary>
    Friend Module Screen
        Private c_pending As Boolean
        Private c_last As String = ""

        Sub Invalidate()
            If c_pending Then Return
            c_pending = True
            CoreDispatcher.Main.Post(AddressOf Render)
        End Sub

        Private Sub Render()
            c_pending = False
            Dim text As New StringBuilder
            Window.Current.Content?.Render(text)
            If text.ToString = c_last Then Return
            c_last = text.ToString
            Console.Write(c_last & vbLf)
        End Sub
    End Module

    Public Class DispatcherTimer
        Private c_timer As Timer

        Public Property Interval As TimeSpan

        Public Event Tick As EventHandler(Of Object)

        Public Sub Start()
            [Stop]()
            Dim timer As Timer = Nothing
            timer = New Timer(Sub() CoreDispatcher.Main.Post(Sub() If c_timer Is timer Then RaiseEvent Tick(Me, Nothing)),
                              Nothing, Interval, Interval)
            c_timer = timer
        End Sub

        Public Sub [Stop]()
            c_timer?.Dispose()
            c_timer = Nothing
        End Sub
    End Class

    Public Enum Visibility
        Visible = 0
        Collapsed = 1
    End Enum

    Public Structure Thickness
        Public Left, Top, Right, Bottom As Double

        Public Sub New(left As Double, top As Double, right As Double, bottom As Double)
            Me.Left = left : Me.Top = top : Me.Right = right : Me.Bottom = bottom
        End Sub
    End Structure

    Public Class RoutedEventArgs
    End Class

    Public Class UIElement
        Private c_visibility As Visibility
        Friend XName As String
        Friend Parent As UIElement
        Friend ReadOnly Parts As New Controls.UIElementCollection(Me)

        Public Property Visibility As Visibility
            Get
                Return c_visibility
            End Get
            Set(value As Visibility)
                c_visibility = value
                Screen.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Whether the element is in the window's tree, as a loaded element is.
        ''' </summary>
        Friend ReadOnly Property IsLoaded As Boolean
            Get
                Dim top = Me
                While top.Parent IsNot Nothing
                    top = top.Parent
                End While
                Return top Is Window.Current.Content
            End Get
        End Property

        Friend Sub Render(text As StringBuilder)
            If Visibility = Visibility.Collapsed Then Return
            Dim line = Describe()
            If line IsNot Nothing Then text.AppendLine(line)
            For Each part In Parts
                part.Render(text)
            Next
        End Sub

        Friend Overridable Function Describe() As String
            Return Nothing
        End Function
    End Class

    Public Class FrameworkElement
        Inherits UIElement

        ''' <summary>
        ''' Margin and MaxWidth are only stored here. Nothing is laid out, so they change nothing
        ''' that is printed, unlike UWP, which measures and arranges with them.
        ''' </summary>
        Public Property Margin As Thickness
        Public Property MaxWidth As Double = Double.PositiveInfinity
    End Class

End Namespace
