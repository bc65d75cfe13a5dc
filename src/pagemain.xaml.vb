' Startup page that loads the configuration, retrying until it succeeds, then starts networking
' and hands over to the content page or the maintenance page. While it waits, it shows download
' progress from PageController.ContentDownloading in lblStatus.
Imports Windows.System
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls

Public NotInheritable Class pageMain
    Inherits Page

    ''' <summary>
    ''' Main page - do redirects, initialize network connection
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()

    End Sub

    Protected Overrides Async Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
        AddHandler PageController.ContentDownloading, Sub(c As Integer, tot As Integer)
                                                          lblStatus.Text = String.Format("Загрузка контента {0} из {1}", c, tot)
                                                      End Sub
        Dim retries As Integer
        ' init config when needed
        While True
            Try
                If Await PageController.LoadConfiguration() Then Exit While
            Catch ex As Exception
                Debug.WriteLine("can't get profile: " + ex.ToString())
                retries += 1
            End Try
            ' Only exceptions count toward the limit, so a load that returns False keeps retrying
            ' every 3 seconds, while the 100th exception restarts the device after one second.
            If retries = 100 Then
                ShutdownManager.BeginShutdown(ShutdownKind.Restart, TimeSpan.FromSeconds(1))
                Return
            End If
            Await Task.Delay(3000)
        End While
        ' Start network
        Network.StartNetwork()
        PageController.StartNetworkWatcher()

        If PageController.HasContent Then
            Frame.Navigate(GetType(pageAdv))
        Else
            Frame.Navigate(GetType(pageMaintenance))
        End If
    End Sub

End Class
