Imports Windows.UI.Core
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls

''' <summary>
''' Maintenance page - show when no video or downloading
''' </summary>
Public NotInheritable Class pageMaintenance
    Inherits Page

    ''' <summary>
    ''' re-check every minute
    ''' </summary>
    Private WithEvents c_timer As New DispatcherTimer
    ''' <summary>
    ''' download progress shown in lblStatus, kept to be removed when the page is left
    ''' </summary>
    Private c_downloading As PageController.ContentDownloadingEventHandler
    Protected Overrides Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
        MyBase.OnNavigatedTo(e)
        AddHandler PageController.NeedSwitch, AddressOf DoSwitch
        c_downloading = Sub(c As Integer, tot As Integer)
                            lblStatus.Text = String.Format("Загрузка контента {0} из {1}", c, tot)
                        End Sub
        AddHandler PageController.ContentDownloading, c_downloading
        ' show default content
        lblStatus.Text = PageController.Name + " (" + PageController.MAC + ")"
        c_timer.Interval = New TimeSpan(0, 1, 0)
        c_timer.Start()
    End Sub
    Protected Overrides Sub OnNavigatingFrom(e As Navigation.NavigatingCancelEventArgs)
        ' Unsubscribe and stop the reload so a page that has been left cannot navigate the frame.
        RemoveHandler PageController.NeedSwitch, AddressOf DoSwitch
        RemoveHandler PageController.ContentDownloading, c_downloading
        c_timer.Stop()
    End Sub
    Private Sub DoSwitch()
        ' Navigation is marshalled onto the UI dispatcher so it works whichever thread raises
        ' NeedSwitch.
        Dispatcher.RunAsync(CoreDispatcherPriority.Normal, Sub()
                                                               ' Navigating to itself would rebuild this page, so a
                                                               ' switch to the maintenance page, or to none yet, is ignored.
                                                               If PageController.DestinationPage IsNot Nothing AndAlso PageController.DestinationPage IsNot GetType(pageMaintenance) Then
                                                                   Frame.Navigate(PageController.DestinationPage)
                                                               End If
                                                           End Sub)
    End Sub
    Private Async Sub c_timer_Tick(sender As Object, e As Object) Handles c_timer.Tick
        ' Stop the timer while reloading so a slow load cannot overlap the next tick. It starts
        ' again only if there is still no content, also after a failed load.
        c_timer.Stop()
        Try
            Await PageController.LoadConfiguration()
        Catch ex As Exception
        End Try

        If PageController.HasContent Then
            Frame.Navigate(GetType(pageAdv))
        Else
            c_timer.Start()
        End If
    End Sub
End Class
