' Plays the scheduler's current content item, a video or a timed image, and moves on by navigating
' the frame to a new instance of this page. OnNavigatedTo captures PageController.CurrentContent
' in c_el. The video's MediaEnded event or the timer then calls PageController.SwitchContent and
' compares the new current item with c_el. A NeedSwitch event sends the frame to another
' destination page. Leaving the page unsubscribes from NeedSwitch and stops the timer.
Imports Windows.Storage.Streams
Imports Windows.UI.Core
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media.Imaging

Public NotInheritable Class pageAdv
    Inherits Page

    ''' <summary>
    ''' Item shown by this page, captured on arrival; a different reference after SwitchContent
    ''' means a new item has to be shown.
    ''' </summary>
    Dim c_el As PageController.Content = Nothing
    ''' <summary>
    ''' how long a picture stays; with no content, re-check every minute
    ''' </summary>
    Private timer As New DispatcherTimer
    Protected Overrides Sub OnNavigatingFrom(e As Navigation.NavigatingCancelEventArgs)
        RemoveHandler PageController.NeedSwitch, AddressOf SwitchTo
        timer.Stop()
    End Sub
    ''' <summary>
    ''' Change to next content 
    ''' </summary>
    Private Sub NextContent()
        PageController.PausedAt = 0 ' set start position
        PageController.SwitchContent()
        ' Getting the same object back means the schedule holds a single item, so the page is not
        ' rebuilt and the video is only played again.
        If PageController.CurrentContent IsNot c_el Then
            Frame.Navigate(GetType(pageAdv))
        Else
            ' we have on item - reload this content
            If c_el.type = PageController.ContentType.Video Then videoAdv.Play()
        End If
    End Sub

    Private Sub videoAdv_MediaEnded(sender As Object, e As RoutedEventArgs)
        NextContent()
    End Sub

    Protected Overrides Async Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
        MyBase.OnNavigatedTo(e)
        AddHandler PageController.NeedSwitch, AddressOf SwitchTo
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   ' The one timer serves both the image duration and the
                                   ' one-minute re-check. It switches only when no other page is
                                   ' requested; otherwise it is left stopped.
                                   If PageController.DestinationPage Is GetType(pageAdv) Or PageController.DestinationPage Is Nothing Then
                                       PageController.SwitchContent()
                                       If PageController.CurrentContent IsNot c_el Then
                                           Frame.Navigate(GetType(pageAdv))
                                       Else
                                           timer.Start()
                                       End If
                                   End If
                               End Sub

        c_el = PageController.CurrentContent
        If c_el Is Nothing Then
            timer.Interval = New TimeSpan(0, 1, 0)
            timer.Start()
            Return
        End If
        If c_el.type = PageController.ContentType.Video Then
            Dim f As IRandomAccessStream = Await c_el.GetContent
            videoAdv.SetSource(f, "")
            ' start from last position (the source resets it, so it is set after)
            videoAdv.Position = TimeSpan.FromMilliseconds(Math.Max(0, PageController.PausedAt))
        Else
            ' None: the image is decoded and cached as the platform does by default.
            imgAdv.Source = New BitmapImage(New Uri(Await c_el.GetPath)) With {.CreateOptions = BitmapCreateOptions.None}

            ' show image for calculated time (expire on switch)
            timer.Interval = PageController.Scheduler.calcSwitchTime(c_el.duration, My.ConfigString.SwitchTime, My.ConfigString.SwitchInterval)
            timer.Start()
        End If
    End Sub
    Private Async Sub SwitchTo()
        Await Dispatcher.RunAsync(CoreDispatcherPriority.Normal, Sub()
                                                                     ' The empty branch keeps the current playback when
                                                                     ' there is no destination or the destination is this
                                                                     ' page. Any other page is navigated to through
                                                                     ' RunAsync, which runs the navigation on the page's
                                                                     ' UI dispatcher.
                                                                     If PageController.DestinationPage Is Nothing Or PageController.DestinationPage Is GetType(pageAdv) Then
                                                                     Else Frame.Navigate(PageController.DestinationPage)
                                                                     End If
                                                                 End Sub)
    End Sub
End Class
