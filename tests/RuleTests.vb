Imports System.Globalization
Imports System.IO
Imports Xunit

''' <summary>
''' The rules that the jobs rest on.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub BalsTakesTheEndingOfTheNumber()
        ' The Russian ending follows the last digits: 1 takes балл, 2 to 4 take балла, and the
        ' rest take баллов. Endings 11 to 14 take баллов, as 111 shows.
        For Each expected In {"1 балл", "2 балла", "4 балла", "5 баллов", "11 баллов", "14 баллов", "20 баллов", "21 балл", "111 баллов"}
            ' The number comes from the text before the space.
            Assert.Equal(expected, Functions.Bals(CDbl(expected.Split(" ")(0))))
        Next
    End Sub

    <Fact>
    Public Sub OrderSumsAndDiscountsRoundEachLineToCents()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<order><item id='1' code='1' count='1' price='0.125' discount='0.125' /><item id='2' code='2' count='1' price='0.125' discount='0.125' /></order>")
        Dim order As New OrderData(1)
        For Each item As Xml.XmlElement In doc.DocumentElement.ChildNodes
            order.Items.Add(New OrderData.Entry(item))
        Next
        ' Each line is rounded to cents before summing: 0.125 rounds to 0.12, giving 0.24.
        ' Rounding the total of 0.25 instead would not give 0.24.
        Assert.Equal(0.24, order.GetSum)
        Assert.Equal(0.24, order.GetDiscount)
    End Sub

    <Fact>
    Public Sub GetDataTakesTheFirstKeyUnescapedOrTheDefault()
        ' Two "id" keys and a percent-encoded message. GetData returns the first match, unescaped.
        PageController.DestinationData = {New KeyValuePair(Of String, String)("id", "1"), New KeyValuePair(Of String, String)("id", "2"),
                                          New KeyValuePair(Of String, String)("message", "%D0%92%D0%B0%D1%88%20%2B7")}
        Assert.Equal("1", PageController.GetData("id"))
        Assert.Equal("Ваш +7", PageController.GetData("message"))
        Assert.Equal("0", PageController.GetData("scope", "0"))
        ' With no data at all, every key gets the given default.
        PageController.DestinationData = Nothing
        Assert.Equal("0", PageController.GetData("id", "0"))
    End Sub

    <Fact>
    Public Sub ValReadsALeadingDotDecimalNumberWhateverTheCulture()
        Dim culture = CultureInfo.CurrentCulture
        Try
            ' The empty name is the invariant culture. ru-RU uses a comma decimal, yet "2.5" must
            ' still read as 2.5.
            For Each cultureName In {"", "ru-RU"}
                CultureInfo.CurrentCulture = New CultureInfo(cultureName)
                Assert.Equal(2.5, Functions.Val("2.5"))
                ' Trailing text after the number is ignored, and text with no leading number gives
                ' 0.
                Assert.Equal(150.5, Functions.Val("150.5 руб."))
                Assert.Equal(0, Functions.Val(""))
                Assert.Equal(0, Functions.Val("нет"))
            Next
        Finally
            ' The culture is restored so that later tests run unaffected.
            CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub PictureStaysItsOwnTimeOrTheDefaultButNeverUnderTheInterval()
        ' A positive duration is used as is, while zero or a negative one falls back to the
        ' default of 10. The last argument is a floor, so 2 against 3 gives 3.
        Assert.Equal(TimeSpan.FromSeconds(5), PageController.Scheduler.calcSwitchTime(5, 10, 1))
        Assert.Equal(TimeSpan.FromSeconds(10), PageController.Scheduler.calcSwitchTime(0, 10, 1))
        Assert.Equal(TimeSpan.FromSeconds(10), PageController.Scheduler.calcSwitchTime(-3, 10, 1))
        Assert.Equal(TimeSpan.FromSeconds(3), PageController.Scheduler.calcSwitchTime(2, 10, 3))
    End Sub

    <Fact>
    Public Sub ContentThatIsNotAPlainFileNameIsNeitherDownloadedNorPlayed()
        Using display As New Display
            ' Guids containing "..", a slash or a parent reference would point outside the
            ' contents folder. Only the plain guid may be downloaded and shown.
            display.StartServer(monitor:="<monitor><groups>" &
                "<item guid='../evil' ext='jpg' duration='1' type='0' /><item guid='sub/evil' ext='jpg' duration='1' type='0' />" &
                "<item guid='..' ext='' duration='1' type='0' />" &
                "<item guid='7c9e6679-7425-40de-944b-e07fc1f90ae7' ext='jpg' duration='1' type='0' /></groups></monitor>")
            display.StartApp()
            Dim contents = Path.Combine(display.LocalFolder, "contents")
            display.WaitFor("[pageAdv]", "imgAdv: file://" & Path.Combine(contents, "7c9e6679-7425-40de-944b-e07fc1f90ae7.jpg"))
            Assert.Single(Directory.GetFiles(contents))
            ' Nothing was written in the folder above contents either.
            Assert.False(File.Exists(Path.Combine(display.LocalFolder, "evil.jpg")))
        End Using
    End Sub
End Class
