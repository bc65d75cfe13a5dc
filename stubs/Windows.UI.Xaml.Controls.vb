' Stand-in for the controls, navigation and media types of Windows.UI.Xaml (UWP), which this machine doesn't
' have: they keep what the program sets on them, and the renderer prints what they show.
Imports Windows.Storage.Streams
Imports Windows.UI.Core
Imports Windows.UI.Xaml.Media
Imports Windows.UI.Xaml.Navigation

Namespace Windows.UI.Xaml.Controls

    Public Class UIElementCollection
        Inherits ObjectModel.Collection(Of UIElement)

        Private ReadOnly c_owner As UIElement

        Friend Sub New(owner As UIElement)
            c_owner = owner
        End Sub

        ''' <summary>
        ''' No check is made that the element already has a parent, so one element can sit in two
        ''' collections. UWP throws when a child of another element is added.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As UIElement)
            MyBase.InsertItem(index, item)
            item.Parent = c_owner
            Screen.Invalidate()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Parent = Nothing
            MyBase.RemoveItem(index)
            Screen.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each element In Items
                element.Parent = Nothing
            Next
            MyBase.ClearItems()
            Screen.Invalidate()
        End Sub
    End Class

    Public Class Frame
        Inherits FrameworkElement

        Public Event NavigationFailed(sender As Object, e As NavigationFailedEventArgs)

        Public ReadOnly Property Content As Object
            Get
                Return Parts.FirstOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Creates the page, lets the old one go and shows the new one.
        ''' </summary>
        Public Function Navigate(sourcePageType As Type, Optional parameter As Object = Nothing) As Boolean
            Dim page As Page
            Try
                page = CType(Activator.CreateInstance(sourcePageType), Page)
            Catch ex As Exception
                RaiseEvent NavigationFailed(Me, New NavigationFailedEventArgs(sourcePageType))
                Return False
            End Try
            ' The old page cannot cancel, because NavigatingCancelEventArgs has no Cancel here,
            ' and it gets no OnNavigatedFrom. In UWP, both take part in navigation.
            TryCast(Content, Page)?.OnNavigatingFrom(New NavigatingCancelEventArgs)
            Parts.Clear()
            Parts.Add(page)
            page.c_frame = Me
            ' The parameter is dropped and the page gets empty args. UWP hands the parameter over
            ' in NavigationEventArgs.Parameter.
            page.OnNavigatedTo(New NavigationEventArgs)
            Return True
        End Function
    End Class

    Public Class UserControl
        Inherits FrameworkElement
    End Class

    Public Class Page
        Inherits UserControl

        Friend c_frame As Frame

        Public ReadOnly Property Frame As Frame
            Get
                Return c_frame
            End Get
        End Property

        Public ReadOnly Property Dispatcher As CoreDispatcher = CoreDispatcher.Main

        Protected Friend Overridable Sub OnNavigatedTo(e As NavigationEventArgs)
        End Sub

        Protected Friend Overridable Sub OnNavigatingFrom(e As NavigatingCancelEventArgs)
        End Sub

        Friend Overrides Function Describe() As String
            Return "[" & Me.GetType.Name & "]"
        End Function
    End Class

    Public Class Panel
        Inherits FrameworkElement

        Public ReadOnly Property Children As UIElementCollection
            Get
                Return Parts
            End Get
        End Property
    End Class

    Public Class Grid
        Inherits Panel
    End Class

    Public Class StackPanel
        Inherits Panel
    End Class

    Public Class ScrollViewer
        Inherits FrameworkElement
    End Class

    Public Class TextBlock
        Inherits FrameworkElement

        Private c_text As String = ""

        Public Property FontSize As Double

        Public Property Text As String
            Get
                Return c_text
            End Get
            Set(value As String)
                c_text = value
                Screen.Invalidate()
            End Set
        End Property

        Friend Overrides Function Describe() As String
            Return XName & ": " & Text
        End Function
    End Class

    Public Class Image
        Inherits FrameworkElement

        Private c_source As ImageSource

        Public Property Source As ImageSource
            Get
                Return c_source
            End Get
            Set(value As ImageSource)
                c_source = value
                Screen.Invalidate()
            End Set
        End Property

        Friend Overrides Function Describe() As String
            Return XName & ": " & If(Source?.ToString, "")
        End Function
    End Class

    ''' <summary>
    ''' Plays what it was given for a few seconds, then raises MediaEnded, while it is in the window.
    ''' </summary>
    Public Class MediaElement
        Inherits FrameworkElement

        Private c_source As String = ""
        Private c_state As String = "Closed"

        Public Property Position As TimeSpan

        Public Event MediaEnded(sender As Object, e As RoutedEventArgs)

        Public Sub SetSource(stream As IRandomAccessStream, mimeType As String)
            c_source = CType(stream, FileRandomAccessStream).Path
            Play()
        End Sub

        Public Sub Play()
            ' MediaEnded comes three seconds after each Play, whatever the file holds. UWP raises
            ' it when playback reaches the end of the media.
            Dim timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(3)}
            AddHandler timer.Tick, Sub()
                                       timer.Stop()
                                       If Not IsLoaded Then Return
                                       c_state = "Stopped"
                                       Screen.Invalidate()
                                       RaiseEvent MediaEnded(Me, New RoutedEventArgs)
                                   End Sub
            c_state = "Playing"
            Screen.Invalidate()
            timer.Start()
        End Sub

        Friend Overrides Function Describe() As String
            Return XName & ": " & c_source & " " & c_state
        End Function
    End Class

End Namespace

Namespace Windows.UI.Xaml.Shapes

    Public Class Rectangle
        Inherits FrameworkElement
    End Class

End Namespace

Namespace Windows.UI.Xaml.Navigation

    Public Class NavigationEventArgs
    End Class

    Public Class NavigatingCancelEventArgs
    End Class

    Public Class NavigationFailedEventArgs
        Friend Sub New(sourcePageType As Type)
            Me.SourcePageType = sourcePageType
        End Sub

        Public ReadOnly Property SourcePageType As Type
    End Class

End Namespace

Namespace Windows.UI.Xaml.Media

    Public MustInherit Class ImageSource
    End Class

End Namespace

Namespace Windows.UI.Xaml.Media.Imaging

    Public Enum BitmapCreateOptions
        None = 0
    End Enum

    Public Class BitmapImage
        Inherits ImageSource

        Private ReadOnly c_uri As Uri

        Public Sub New(uriSource As Uri)
            c_uri = uriSource
        End Sub

        Public Property CreateOptions As BitmapCreateOptions

        ''' <summary>
        ''' Returns the URI, which the renderer prints. A UWP BitmapImage returns its type name, and
        ''' unlike this one it loads the image.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return c_uri.ToString
        End Function
    End Class

End Namespace
