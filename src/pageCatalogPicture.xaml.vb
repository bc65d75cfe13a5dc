' Shows one picture, whose address comes from PageController data as an explicit url or as one
' built from id and scope. While the page is shown it handles PageController.NeedSwitch: each
' switch either reloads the picture or navigates the frame to the requested page type.
Option Strict On
Option Explicit On
Option Infer Off

Imports Windows.Foundation
Imports Windows.UI.Core
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Documents
Imports Windows.UI.Xaml.Input
Imports Windows.UI.Xaml.Media
Imports Windows.UI.Xaml.Media.Imaging
Imports Windows.UI.Xaml.Navigation

'''<summary>
''' Preview a single picture
''' </summary>
Public NotInheritable Class pageCatalogPicture
    Inherits Page

    Public Sub New()

        InitializeComponent()

    End Sub

    Protected Overrides Sub OnNavigatedTo(ByVal e As NavigationEventArgs)

        MyBase.OnNavigatedTo(e)
        AddHandler PageController.NeedSwitch, AddressOf DoSwitch
        LoadImage()

    End Sub

    Protected Overrides Sub OnNavigatingFrom(ByVal e As NavigatingCancelEventArgs)

        ' Unsubscribing stops the event from reaching a page that is no longer shown.
        RemoveHandler PageController.NeedSwitch, AddressOf DoSwitch

    End Sub

    Private Sub DoSwitch()

        ' Frame and picPreview must be touched on the UI thread, so the work is queued on this
        ' page's dispatcher without awaiting it.
        Me.Dispatcher.RunAsync(CoreDispatcherPriority.Normal,
           Sub()

               If PageController.DestinationPage IsNot GetType(pageCatalogPicture) Then
                   Frame.Navigate(PageController.DestinationPage)
                   Exit Sub
               End If

               LoadImage()

           End Sub)

    End Sub

    Private Sub LoadImage()

        ' A non-numeric stored value makes CInt throw.
        Dim id As Integer = CInt(PageController.GetData("id", "0"))
        Dim scope As Integer = CInt(PageController.GetData("scope", "0"))
        Dim url As String = PageController.GetData("url", "")
        ' Without a url, id 5 and scope 2 give the address ending in "/f/2/5.jpg".
        If String.IsNullOrEmpty(url) Then url = String.Format("http://images.shop.example/img/f/{1}/{0}.jpg", id, scope)
        picPreview.Source = New BitmapImage(New Uri(url, UriKind.Absolute))

    End Sub

End Class
