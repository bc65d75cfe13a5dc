Imports System.IO
Imports System.Net
Imports System.Text
Imports Xunit

''' <summary>
''' One test a job, through the program as it runs, its control server and the stand-in back end.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Content files are named after the item guid plus its extension. The first test asserts that
    ''' exactly these two names end up in the contents folder, so the default configuration must
    ''' list one video and one picture with these guids.
    ''' </summary>
    Private Const Video = "3f2504e0-4f89-11d3-9a0c-0305e82c3301.mp4"
    Private Const Picture = "7c9e6679-7425-40de-944b-e07fc1f90ae7.jpg"
    ''' <summary>
    ''' A configuration with no items. Every test that uses it waits on the maintenance page rather
    ''' than on adverts.
    ''' </summary>
    Private Const NoItems = "<monitor><groups /></monitor>"
    ''' <summary>
    ''' A single picture item with guid "missing". The tests use it to get a download count of one.
    ''' </summary>
    Private Const Missing = "<monitor><groups><item guid='missing' ext='jpg' duration='5' type='0' /></groups></monitor>"

    <Fact>
    Public Sub StartUpLoadsTheConfigurationDownloadsItsContentRemovesTheRestAndShowsAdverts()
        Using display As New Display
            Dim contents = Path.Combine(display.LocalFolder, "contents")
            Directory.CreateDirectory(contents)
            ' A file that no configuration item names. The later assertion that only the two
            ' configured files remain shows that start-up deletes it.
            File.WriteAllText(Path.Combine(contents, "gone.jpg"), "old")
            display.StartServer()
            display.StartApp()
            ' The status line reports downloads as "N из M" (N of M). Both steps must show on the
            ' main page before adverts start.
            display.WaitFor("[pageMain]", "lblStatus: Загрузка контента 1 из 2")
            display.WaitFor("[pageMain]", "lblStatus: Загрузка контента 2 из 2")
            display.WaitFor("[pageAdv]", "videoAdv: " & Path.Combine(contents, Video) & " Playing")
            ' Sorting makes the comparison independent of the order in which files are listed. The
            ' video name sorts first because "3" comes before "7".
            Assert.Equal({Video, Picture}, Directory.GetFiles(contents).Select(AddressOf Path.GetFileName).Order)
            ' The downloaded file must hold exactly the bytes the server returned for the video.
            Assert.Equal("MP4", File.ReadAllText(Path.Combine(contents, Video)))
        End Using
        Using display As New Display
            ' A fresh display whose server offers the video and a picture item the server has no
            ' content for.
            display.StartServer(monitor:="<monitor><groups><item guid='3f2504e0-4f89-11d3-9a0c-0305e82c3301' ext='mp4' duration='5' type='1' />" &
                                         "<item guid='missing' ext='jpg' duration='5' type='0' /></groups></monitor>")
            display.StartApp()
            display.WaitFor("[pageMain]", "lblStatus: Загрузка контента 2 из 2")
            ' After counting two items, a later round counts only one. The first argument gives
            ' this wait its own time limit.
            display.WaitFor(10, "[pageMain]", "lblStatus: Загрузка контента 1 из 1")
        End Using
    End Sub

    <Fact>
    Public Sub TheMacComesFromMacTxtElseFromTheWirelessAdapterElseIsTestDevice()
        Using display As New Display
            ' A MAC written in mac.txt takes precedence over any other source.
            File.WriteAllText(Path.Combine(display.LocalFolder, "mac.txt"), "11:22:33:44:55:66")
            display.StartServer(8090, NoItems)
            display.StartApp(8090, "127.0.0.1")
            display.WaitFor("[pageMaintenance]", "lblStatus: " & Display.Host & " (11:22:33:44:55:66)")
        End Using
        Using display As New Display, portal As New HttpListener
            portal.Prefixes.Add("http://127.0.0.1:8080/")
            portal.Start()
            ' GetContext blocks until the app calls, then the task serves that one request and
            ' ends.
            Task.Run(Sub()
                         Dim context = portal.GetContext()
                         ' The Ethernet adapter comes first, but the IEEE 802.11 one is chosen.
                         ' Its address is lowercased with dashes turned to colons, so
                         ' AA-BB-CC-DD-EE-0F becomes aa:bb:cc:dd:ee:0f.
                         context.Response.OutputStream.Write(Encoding.UTF8.GetBytes(
                             "{""Adapters"":[{""Type"":""Ethernet"",""HardwareAddress"":""11-11-11-11-11-11""}," &
                             "{""Type"":""IEEE 802.11"",""HardwareAddress"":""AA-BB-CC-DD-EE-0F""}]}"))
                         context.Response.Close()
                     End Sub)
            display.StartServer(8090, NoItems)
            display.StartApp(8090, "127.0.0.1")
            display.WaitFor("[pageMaintenance]", "lblStatus: " & Display.Host & " (aa:bb:cc:dd:ee:0f)")
            ' The adapter's address is saved to mac.txt, so later starts find it there.
            Assert.Equal("aa:bb:cc:dd:ee:0f", File.ReadAllText(Path.Combine(display.LocalFolder, "mac.txt")))
        End Using
        ' With no mac.txt and no listener on 8080, the status falls back to TESTDEVICE.
        Using display As New Display
            display.StartServer(8090, NoItems)
            display.StartApp(8090, "127.0.0.1")
            display.WaitFor("[pageMaintenance]", "lblStatus: " & Display.Host & " (TESTDEVICE)")
        End Using
    End Sub

    <Fact>
    Public Sub AdvertsShowAPictureForItsTimeMoveOnWhenAVideoEndsAndWrap()
        Using display As New Display
            display.StartServer()
            display.StartApp()
            Dim contents = Path.Combine(display.LocalFolder, "contents")
            display.WaitFor("[pageAdv]", "videoAdv: " & Path.Combine(contents, Video) & " Playing")
            display.WaitFor("[pageAdv]", "imgAdv: file://" & Path.Combine(contents, Picture))
            ' Timing starts when the picture appears. The wait that follows spans the picture's
            ' time on screen, until the list wraps back to the video.
            Dim shown = Date.Now
            display.WaitFor("[pageAdv]", "videoAdv: " & Path.Combine(contents, Video) & " Playing")
            ' The window from 4.5 to 8 seconds leaves room for polling delays around the picture's
            ' duration.
            Assert.InRange((Date.Now - shown).TotalSeconds, 4.5, 8)
        End Using
    End Sub

    <Fact>
    Public Sub TheMaintenancePageShowsNameAndMacThenCountsTheDownloads()
        Using display As New Display
            File.WriteAllText(Path.Combine(display.LocalFolder, "mac.txt"), "11:22:33:44:55:66")
            display.StartServer(monitor:=NoItems)
            display.StartApp()
            display.WaitFor("[pageMaintenance]", "lblStatus: " & Display.Host & " (11:22:33:44:55:66)")
            ' An act with no page of its own. The waits below show the maintenance page stays.
            display.Send("/set?act=none")
            ' The server's monitor.xml is rewritten while the app runs. The app picks up the
            ' change and starts counting downloads without a restart.
            File.WriteAllText(Path.Combine(display.Data, "monitor.xml"), Missing)
            display.WaitFor("[pageMaintenance]", "lblStatus: Загрузка контента 1 из 1")
            ' Restoring the two-item configuration raises the count to two, and adverts follow
            ' once the downloads finish.
            File.Copy(Path.Combine(AppContext.BaseDirectory, "data", "monitor.xml"), Path.Combine(display.Data, "monitor.xml"), True)
            display.WaitFor("[pageMaintenance]", "lblStatus: Загрузка контента 1 из 2")
            display.WaitFor("[pageAdv]")
        End Using
        Using display As New Display
            display.StartServer(monitor:=NoItems)
            display.StartApp()
            display.WaitFor("[pageMaintenance]")
            File.Copy(Path.Combine(AppContext.BaseDirectory, "data", "monitor.xml"), Path.Combine(display.Data, "monitor.xml"), True)
            display.Send("/set?act=check&string=1")
            display.WaitFor("[pageCheckString]")
            ' The check page stays open through a 70-second pause. A wait for "[" matches any
            ' page, so only the new string is required.
            Threading.Thread.Sleep(70000)
            display.Send("/set?act=check&string=2")
            Assert.Contains("lblPhoneNumber: 2", display.WaitFor("["))
        End Using
    End Sub

    <Fact>
    Public Sub SetRepliesInXmlAndOpensThePageOfItsAct()
        Using display As New Display
            display.StartServer()
            display.StartApp()
            display.WaitFor("[pageAdv]")
            ' The reply echoes the query, reports result 1 and carries a fresh guid as its id.
            Dim reply = XElement.Parse(display.Send("/set?act=check&string=1"))
            Assert.Equal("act=check&string=1", reply.<query>.Value)
            Assert.Equal("1", reply.<result>.Value)
            Assert.True(Guid.TryParse(reply.<id>.Value, Nothing))
            display.WaitFor("[pageCheckString]")
            ' Each entry is "query|expected page". An empty query and id=0 return to adverts, a
            ' non-zero id alone opens the order, and act=image opens the catalog picture page.
            For Each act In {"act=catalog&id=1&scope=1|[pageCatalogPicture]", "act=order&id=5678|[pageOrder]",
                             "act=image&url=http%3A%2F%2Fa.example%2Fb.jpg|[pageCatalogPicture]", "|[pageAdv]",
                             "id=5678|[pageOrder]", "id=0|[pageAdv]"}
                display.Send("/set?" & act.Split("|")(0))
                display.WaitFor(10, act.Split("|")(1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TheOrderPageShowsTheOrderAndReloadsTheSameIdInPlace()
        Using display As New Display
            Dim server = display.StartServer()
            ' The Russian culture gives comma decimals and dd.MM.yyyy dates, as the labels below
            ' expect.
            display.StartApp(culture:="ru_RU.UTF-8")
            display.WaitFor("[pageAdv]")
            ' An order request without an id still opens the order page.
            display.Send("/set?act=order")
            display.WaitFor("[pageOrder]")
            display.Send("/set?act=order&id=1234")
            ' Id 1234 is shown as 001-234. The sum 644,8 is the line sums 201,00 + 191,80 +
            ' 252,00, where 2,50 × 80,40 = 201,00.
            Dim frame = display.WaitFor("[pageOrder]", "lblOrder: 001-234 от 01.12.2026", "lblSum: 644,8")
            ' The card number is masked except for its last four digits, and the balance takes the
            ' plural form that Bals picks for 150,5.
            For Each line In {"lblCardID: (***) ***-45-67", "lblCardBalance: 150,5 баллов",
                              "lblName: Хлеб ржаной", "lblCount: 2,50", "lblPrice: 80,40", "lblSum: 201,00",
                              "lblName: Молоко 3,2%", "lblSum: 191,80", "lblName: Сыр", "lblSum: 252,00",
                              "lblDiscoun: 23,1", "lblBonus: +8",
                              "lblBibigon: Иван Сергеевич, Вы полноценный участник бонусной программы, но не получили пластиковую карту."}
                Assert.Contains(line, frame)
            Next
            Dim orders = Path.Combine(display.Data, "orders.xml")
            ' The server's order data is edited: the bread count goes from 2.5 to 3 and the cheese
            ' is renamed.
            File.WriteAllText(orders, File.ReadAllText(orders).Replace("count=""2.5""", "count=""3""").Replace("name=""Сыр""", "name=""Сыр твёрдый"""))
            display.Send("/set?act=order&id=1234")
            frame = display.WaitFor()
            Assert.Contains("lblOrder: 001-234 от 01.12.2026", frame)
            Assert.Contains("lblName: Сыр твёрдый", frame)
            ' Requesting the same id again shows the new data on the same page: 3 × 80,40 =
            ' 241,20.
            Assert.Contains("lblSum: 241,20", frame)
            ' Once the server is gone, the order request cannot load. Two seconds later the app
            ' must still open the check page.
            server.Kill()
            display.Send("/set?act=order&id=1234")
            Threading.Thread.Sleep(2000)
            display.Send("/set?act=check&string=1")
            display.WaitFor("[pageCheckString]")
        End Using
    End Sub

    <Fact>
    Public Sub TheCheckStringPageShowsTheStringAndAMessageOnlyWhenGiven()
        Using display As New Display
            display.StartServer()
            display.StartApp()
            display.WaitFor("[pageAdv]")
            display.Send("/set?act=check&string=%2B7%20900%20123-45-67")
            ' Without a message parameter, the frame contains no lblMessage line at all. The "+"
            ' has to be sent as %2B.
            Assert.DoesNotContain("lblMessage", display.WaitFor("[pageCheckString]", "lblPhoneNumber: +7 900 123-45-67"))
            ' The message arrives percent-encoded as UTF-8, and the page shows it unescaped.
            display.Send("/set?act=check&string=42&message=%D0%92%D0%B0%D1%88%20%D0%BD%D0%BE%D0%BC%D0%B5%D1%80")
            display.WaitFor("[pageCheckString]", "lblMessage: Ваш номер", "lblPhoneNumber: 42")
        End Using
    End Sub

    <Fact>
    Public Sub TheCatalogPictureComesByIdAndScopeOrByUrl()
        Using display As New Display
            display.StartServer()
            display.StartApp()
            display.WaitFor("[pageAdv]")
            display.Send("/set?act=catalog&id=15&scope=3")
            ' The picture path is built from scope then id: scope 3 and id 15 give f/3/15.jpg.
            display.WaitFor("[pageCatalogPicture]", "picPreview: http://images.shop.example/img/f/3/15.jpg")
            display.Send("/set?act=image&url=http%3A%2F%2Fimages.shop.example%2Fbanner.jpg")
            ' A url parameter is unescaped and shown as given.
            display.WaitFor("[pageCatalogPicture]", "picPreview: http://images.shop.example/banner.jpg")
        End Using
    End Sub

    <Fact>
    Public Sub UpdateAnswersUpdateOk()
        Using display As New Display
            display.StartServer()
            display.StartApp()
            display.WaitFor("[pageAdv]")
            ' The update request answers with the literal text UPDATEOK.
            Assert.Equal("UPDATEOK", display.Send("/update"))
        End Using
    End Sub
End Class
