' Shows a string and an optional message read from PageController. While the page is shown it
' listens for NeedSwitch and either navigates to the requested page or refreshes its own labels.
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls

Public NotInheritable Class pageCheckString
    Inherits Page


    Public Sub New()
        InitializeComponent()
    End Sub


    Protected Overrides Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
        MyBase.OnNavigatedTo(e)
        ' The handler is removed again in OnNavigatingFrom, so a page that has been left stops
        ' reacting to switches.
        AddHandler PageController.NeedSwitch, AddressOf DoSwitch
        FillNumber()
    End Sub


    Protected Overrides Sub OnNavigatingFrom(e As Navigation.NavigatingCancelEventArgs)
        RemoveHandler PageController.NeedSwitch, AddressOf DoSwitch
    End Sub

    Private Sub DoSwitch()
        ' The work runs through the page's Dispatcher because Frame navigation and label updates
        ' have to happen on the UI thread.
        Dispatcher.RunAsync(Windows.UI.Core.CoreDispatcherPriority.Normal,
            Sub()
                If PageController.DestinationPage IsNot GetType(pageCheckString) Then
                    '       Do Not switch to Self
                    Frame.Navigate(PageController.DestinationPage)
                Else
                    ' When the destination is this page, the page refreshes its labels from the
                    ' latest data instead of navigating.
                    FillNumber()
                End If
            End Sub)
    End Sub


    Private Sub FillNumber()
        ' GetData is given "" as its default, so missing data shows as blank text.
        lblPhoneNumber.Text = PageController.GetData("string", "")
        Dim msg As String = PageController.GetData("message", "")
        If msg <> "" Then
            lblMessage.Text = msg
            lblMessage.Visibility = Visibility.Visible
        Else
            lblMessage.Text = ""
        End If
    End Sub

End Class
