Imports System.IO
Imports System.Net
Imports System.Xml
Imports Newtonsoft.Json
Imports Windows.Networking.BackgroundTransfer
Imports Windows.Storage
Imports Windows.Storage.Streams
Imports Windows.UI.Core
Imports Windows.UI.Xaml.Controls

Module PageController
    Public Event NeedSwitch()
    Public Event NeedRefresh()

    Public Property DestinationPage As Type = Nothing
    Public Property DestinationData As KeyValuePair(Of String, String)()

    ''' <summary>
    ''' Gets single item from <seealso cref="DestinationData"/> array
    ''' </summary>
    ''' <param name="key">Data key</param>
    ''' <returns></returns>
    Public Function GetData(key As String, Optional def As String = "") As String
        ' When several items share the key, the first one wins; the value is URL-unescaped before
        ' it is returned, and def comes back unchanged when the key is absent or DestinationData
        ' is Nothing.
        GetData = def
        If DestinationData IsNot Nothing Then
            For Each item In DestinationData
                If item.Key = key Then
                    GetData = Uri.UnescapeDataString(item.Value)
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Starts network watcher for connection/disconnection
    ''' </summary>
    Public Sub StartNetworkWatcher()
        AddHandler Network.DataChanged, New Network.DataChangedEventHandler(AddressOf DataChangedHandler)
    End Sub
    ''' <summary>
    ''' Call this when connection/disconnection was detected
    ''' </summary>
    Private Sub DataChangedHandler()
        Dim action As String = ""
        Dim orderid As String = ""
        If DestinationData IsNot Nothing Then
            ' The loop stops at the first "act" item, so an "id" is picked up only when it comes
            ' before "act"; it is needed only when no "act" is present.
            For Each item In DestinationData
                If item.Key = "act" Then
                    action = item.Value
                    Exit For
                ElseIf item.Key = "id" Then
                    orderid = item.Value
                End If
            Next
        End If
        ' если не обнаружили action, но имеем orderid - сошний показ
        If action = "" And orderid <> "" Then
            ' An id of "0" with no action clears DestinationData, so the next change falls through
            ' to the content or maintenance page.
            If orderid <> "0" Then
                action = "order"
                DestinationData = {
                    New KeyValuePair(Of String, String)("act", "order"),
                    New KeyValuePair(Of String, String)("id", orderid)
                }
            Else
                DestinationData = New KeyValuePair(Of String, String)() {}
            End If
        End If
        ' если DestinationPage не задана из действия - хотим контент или обслуживание
        If action = "" Then
            ' HasContent is false while the rotation list is empty, and the maintenance page is
            ' shown instead of ads.
            If HasContent Then
                DestinationPage = GetType(pageAdv)
            Else
                DestinationPage = GetType(pageMaintenance)
            End If
        Else
            ' иначе - приязываем к заказу или показываем контент магазина
            Select Case action
                Case "check"
                    DestinationPage = GetType(pageCheckString)
                Case "order"
                    DestinationPage = GetType(pageOrder)
                ' Both "catalog" and "image" open the same picture page, which reads its details
                ' through GetData.
                Case "catalog"
                    DestinationPage = GetType(pageCatalogPicture)
                Case "image"
                    DestinationPage = GetType(pageCatalogPicture)
                Case Else
                    ' An unknown action leaves DestinationPage at its previous value, and
                    ' NeedSwitch is still raised below.
                    Debug.WriteLine("Unknown action [" + action + "]")
            End Select
        End If
        RaiseEvent NeedSwitch()
    End Sub
    ''' <summary>
    ''' Makes switch in framework
    ''' </summary>
    Public Sub MakeSwith(disp As CoreDispatcher, frame As Frame)
        ' Navigation must happen on the UI thread, so it is queued on the dispatcher. RunAsync is
        ' not awaited, so this returns before the frame has switched.
        disp.RunAsync(CoreDispatcherPriority.Normal, Sub() frame.Navigate(DestinationPage))
    End Sub


    ''' <summary>
    ''' Gets device mac-address
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property MAC As String
        Get
            Return c_mac
        End Get
    End Property
    ''' <summary>
    ''' Gets device name
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Name As String
        Get
            Return c_name
        End Get
    End Property
    ''' <summary>
    ''' Checks that configuration loaded content
    ''' </summary>
    Public ReadOnly Property HasContent As Boolean
        Get
            Return c_ads.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Remember this value to restart content playing possibly with investitions
    ''' </summary>
    Public Property PausedAt As Single
        Get
            Return c_pausedat
        End Get
        Set(value As Single)
            c_pausedat = value
        End Set
    End Property
    ''' <summary>
    ''' Gets current content to play
    ''' </summary>
    Public ReadOnly Property CurrentContent As Content
        Get
            If c_ads.Count > 0 Then
                ' After a reload the list can be shorter than the saved index, so an out-of-range
                ' index is reset to 0 here rather than failing.
                If c_current <= c_ads.Count - 1 Then
                    Return c_ads(c_current)
                Else
                    c_current = 0
                    Return c_ads(0)
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Event ConfigurationLoaded()
    Public Event ConfigurationChanged()
    Public Event SwitchAds()
    Public Event DownloadContent(current As Integer, total As Integer, percent As Integer)
    Public Event ContentDownloading(cur As Integer, total As Integer)

    ''' <summary>
    ''' Makes shift to next content in advertisement sequence
    ''' </summary>
    Public Sub SwitchContent()
        ' Wraps to 0 after the last item. With an empty list the index stays 0.
        If c_current < c_ads.Count - 1 Then
            c_current += 1
        Else
            c_current = 0
        End If
        RaiseEvent SwitchAds()
    End Sub

    ''' <summary>
    ''' Checks that file is exists
    ''' </summary>
    ''' <param name="id">File id</param>
    ''' <param name="items">Array to check in</param>
    ''' <returns></returns>
    Private Function IsExistsIn(id As String, items As List(Of Content)) As Boolean
        For Each item In items
            If item.id = id Then Return True
        Next item
        Return False
    End Function

    ''' <summary>
    ''' Checks that name is a single file name inside content folder
    ''' </summary>
    ''' <param name="name">File name</param>
    ''' <returns></returns>
    Private Function IsContentFileName(name As String) As Boolean
        ' Rejects invalid file-name characters, which include path separators, and names made only
        ' of dots. For example "..", once trimmed of dots, is empty, so every accepted name stays
        ' a single file inside the content folder.
        Return name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso name.Trim("."c).Length > 0
    End Function


    ''' <summary>
    ''' Gets mac-address
    ''' </summary>
    ''' <returns></returns>
    Private Async Function GetMac() As Task(Of String)
        ' The address is looked up in order: the in-memory value, then mac.txt in local storage,
        ' then the device's local networking API.
        If c_mac <> "" Then Return c_mac
        Dim file = CType(Await ApplicationData.Current.LocalFolder.TryGetItemAsync("mac.txt"), StorageFile)
        If file IsNot Nothing Then
            Using read As New StreamReader((Await file.OpenReadAsync).AsStreamForRead)
                c_mac = read.ReadToEnd
            End Using
            ' An empty mac.txt is deleted so the address is queried again instead of being reused
            ' as empty.
            If c_mac = "" Then
                Await file.DeleteAsync
            Else
                Return c_mac
            End If
        End If
        Dim req = HttpWebRequest.CreateHttp("http://127.0.0.1:8080/api/networking/ipconfig")
        req.UseDefaultCredentials = False
        req.Credentials = New NetworkCredential("Administrator", "<password>")
        Try
            Using resp = CType(Await req.GetResponseAsync, HttpWebResponse)
                If resp.StatusCode = HttpStatusCode.OK Then
                    Using read As New StreamReader(resp.GetResponseStream)
                        Dim str = Await read.ReadToEndAsync
                        Dim xmlmac As XmlDocument
                        Try
                            xmlmac = JsonConvert.DeserializeXmlNode(str, "data")
                        Catch ex As Exception
                            Debug.WriteLine(str)
                            Throw ex
                        End Try
                        Dim key = ""
                        For Each item As XmlElement In xmlmac("data").ChildNodes
                            ' Only the first adapter of type "IEEE 802.11" is used, and its
                            ' hardware address is rewritten, e.g. "AA-BB-CC-DD-EE-FF" to
                            ' "aa:bb:cc:dd:ee:ff". With no such adapter c_mac stays "" and an
                            ' empty mac.txt is written.
                            If item("Type").InnerText = "IEEE 802.11" Then
                                c_mac = item("HardwareAddress").InnerText.Replace("-", ":").ToLower
                                Exit For
                            End If
                        Next item
                        xmlmac = Nothing
                    End Using
                Else
                    Return ""
                End If
            End Using
            file = Await ApplicationData.Current.LocalFolder.CreateFileAsync("mac.txt")
            Dim fs = CType(Await file.OpenAsync(FileAccessMode.ReadWrite), FileRandomAccessStream)
            Using w As New StreamWriter(fs.AsStreamForWrite)
                w.Write(c_mac)
                Await w.FlushAsync
            End Using
            file = Nothing
            Return c_mac
        Catch ex As Exception
            ' Any failure in the query or in writing the file yields this fixed name as the
            ' address.
            Return "TESTDEVICE"
        End Try
    End Function
    ''' <summary>
    ''' Loads configuration
    ''' </summary>
    ''' <returns></returns>
    Public Async Function LoadConfiguration() As Task(Of Boolean)
        ' время для самопроверки
        c_name = Dns.GetHostName.ToLower
        Dim mac = Await GetMac()
        ' Whatever GetMac returned, including "TESTDEVICE", is cached here, so later calls return
        ' it without a new query.
        c_mac = mac
        Dim data = Await Network.RequestData("getConfig&name=" + Network.UrlEncode(c_name) + "&mac=" + Network.UrlEncode(mac))
        If data Is Nothing Then Return False
        Dim ads As New List(Of Content)
        Dim changed As Boolean = False
        ' An empty response leaves ads empty, so the cleanup below deletes every content file and
        ' HasContent becomes false.
        If data.Data.HasChildNodes Then
            For Each item As XmlElement In data.Data("monitor")("groups").ChildNodes
                If item.HasAttributes Then
                    Dim entry As New Content(item)
                    ' Entries whose id and ext do not form a single plain file name are dropped,
                    ' so they are neither downloaded nor played.
                    If IsContentFileName(entry.id + "." + entry.ext) Then
                        ads.Add(entry)
                    End If
                End If
            Next
        End If

        'contentfolder
        Dim oFold = TryCast(Await ApplicationData.Current.LocalFolder.TryGetItemAsync("contents"), StorageFolder)
        If oFold Is Nothing Then oFold = Await ApplicationData.Current.LocalFolder.CreateFolderAsync("contents")
        c_contentfolder = oFold

        ' попробуем скачать недостающие контенты
        Dim content As New List(Of Content)
        For Each item In ads
            Dim fl = TryCast(Await c_contentfolder.TryGetItemAsync(item.id + "." + item.ext), StorageFile)
            If fl Is Nothing Then
                content.Add(item)
            Else
                fl = Nothing
            End If
        Next
        ' The counter is 1-based. For example, three missing files report (1,3), (2,3) and then
        ' (3,3). The percent argument is always 0 here.
        Dim current As Integer = 1
        For Each item In content
            RaiseEvent ContentDownloading(current, content.Count)
            changed = True
            RaiseEvent DownloadContent(current, content.Count, 0)
            Dim sfil As StorageFile = Await c_contentfolder.CreateFileAsync(item.id + "." + item.ext)

            ' скачиваем файл
            Dim downloader As New BackgroundDownloader
            Dim URItoDownload As String = "http://content.example/services/pos-monitor/content/" + item.id + "." + item.ext
            Dim downl As DownloadOperation = downloader.CreateDownload(New Uri(URItoDownload), sfil)
            ' Each download is awaited before the next starts, so files arrive one at a time. A failed
            ' download deletes its file, so the next load downloads it again.
            Try
                Await downl.StartAsync
            Catch ex As Exception
                File.Delete(sfil.Path)
                Throw
            End Try
            current += 1
        Next
        ' удаляем старые контенты
        For Each item In Await c_contentfolder.GetFilesAsync
            ' The id is the text before the first dot, e.g. "abc.mp4" gives "abc". Files whose id
            ' is not in the new list are removed.
            Dim name = item.Name.Split(".")(0)
            If Not IsExistsIn(name, ads) Then
                changed = True
                Await item.DeleteAsync
            End If
        Next
        ' теперь заполняем обратно
        c_ads = ads

        If changed Then
            ' The index is reset only when files were added or removed; otherwise playback keeps
            ' its position.
            c_current = 0
            RaiseEvent ConfigurationChanged()
        End If

        ' запускаем таймер проверки обновлений
        If c_contentrefreshtimer Is Nothing Then
            c_contentrefreshtimer = New Windows.UI.Xaml.DispatcherTimer
            c_contentrefreshtimer.Interval = TimeSpan.FromMinutes(5)
        End If
        c_contentrefreshtimer.Start()

        Return True
    End Function

    ''' <summary>
    ''' Timer work
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub c_contentrefreshtimer_Tick(sender As Object, e As Object) Handles c_contentrefreshtimer.Tick
        ' The timer is stopped during a reload and started again when it ends, whether or not it
        ' succeeded, so reloads never overlap and each runs five minutes after the previous one finished.
        c_contentrefreshtimer.Stop()
        Try
            Await LoadConfiguration()
        Catch ex As Exception
        End Try
        c_contentrefreshtimer.Start()
    End Sub
    ''' <summary>
    ''' Contents downloading timer
    ''' </summary>
    Private WithEvents c_contentrefreshtimer As Windows.UI.Xaml.DispatcherTimer
    ''' <summary>
    ''' Content folder
    ''' </summary>
    Private c_contentfolder As StorageFolder
    ''' <summary>
    ''' Device mac-address
    ''' </summary>
    Private c_mac As String = ""
    ''' <summary>
    ''' Device IP-address
    ''' </summary>
    Private c_ip As String = ""
    ''' <summary>
    ''' Device name
    ''' </summary>
    Private c_name As String = ""
    ''' <summary>
    ''' Rotated contents list
    ''' </summary>
    Private c_ads As New List(Of Content)
    ''' <summary>
    ''' Currently playing content index
    ''' </summary>
    Private c_current As Integer = 0
    ''' <summary>
    ''' Content time to continue
    ''' </summary>
    Private c_pausedat As Single = 0

    ''' <summary>
    ''' Content types (see <seealso cref="Content.type"/>)
    ''' </summary>
    Public Enum ContentType
        Image = 0
        Video = 1
        News = 2
    End Enum

    ''' <summary>
    ''' Advertisement timing
    ''' </summary>
    Public Class Scheduler
        ''' <summary>
        ''' Gets how long a picture stays: its own display time, or switchTime when that is not set, never less than switchInterval
        ''' </summary>
        ''' <param name="displayTime">Content display time (in seconds)</param>
        ''' <param name="switchTime">Default display time (in seconds)</param>
        ''' <param name="switchInterval">Shortest display time (in seconds)</param>
        Public Shared Function calcSwitchTime(displayTime As Integer, switchTime As Integer, switchInterval As Integer) As TimeSpan
            If displayTime <= 0 Then displayTime = switchTime
            Return TimeSpan.FromSeconds(Math.Max(displayTime, switchInterval))
        End Function
    End Class

    ''' <summary>
    ''' Contains information about content
    ''' </summary>
    Public Class Content
        ''' <summary>
        ''' File id
        ''' </summary>
        Public id As String = ""
        ''' <summary>
        ''' File type (0 - image, 1 - video, 2 - news)
        ''' </summary>
        Public type As Integer = 0
        ''' <summary>
        ''' File extension
        ''' </summary>
        Public ext As String = ""
        ''' <summary>
        ''' Time to display (in seconds)
        ''' </summary>
        Public duration As Integer = 10

        ''' <summary>
        ''' Creates new instance of content
        ''' </summary>
        ''' <param name="el"></param>
        Public Sub New(el As XmlElement)
            id = el.GetAttribute("guid")
            ext = el.GetAttribute("ext")
            ' Duration and type must be integer attributes. CInt throws on an empty or non-numeric
            ' value, and one such element fails the whole configuration load.
            duration = CInt(el.GetAttribute("duration"))
            type = CInt(el.GetAttribute("type"))
        End Sub

        Public Sub CloseContent()

        End Sub

        ''' <summary>
        ''' Returns physical path to content
        ''' </summary>
        ''' <returns></returns>
        Public Async Function GetPath() As Task(Of String)
            Dim path As String = ""
            ' This needs LoadConfiguration to have set c_contentfolder first, and the file must
            ' exist in it.
            Dim file = Await PageController.c_contentfolder.TryGetItemAsync(id + "." + ext)
            Dim fl = CType(file, StorageFile)
            path = fl.Path
            fl = Nothing
            Return "file://" + path
        End Function
        Public Async Function GetContent() As Task(Of IRandomAccessStream)
            Dim fl = Await PageController.c_contentfolder.TryGetItemAsync(id + "." + ext)
            Dim f As StorageFile = CType(fl, StorageFile)
            ' The stream is opened read-only, and the caller owns it and must dispose it.
            Return Await f.OpenAsync(FileAccessMode.Read)
        End Function
    End Class
End Module
