' Shows one order on a page: its entry rows, client and card details, discount, bonus and total
' labels, and a message bubble. OnNavigatedTo reads the "id" value from PageController, creates an
' OrderData and awaits BuildData; the OrderBuiled event then fills the captions and builds the
' rows from scratch. While the page is shown it listens to PageController.NeedSwitch. A switch to
' the same order reloads it and updates the rows in place through RefreshOrder, and any other
' switch navigates the Frame away.
Imports Windows.Devices
Imports Windows.Devices.PointOfService
Imports Windows.UI.Core
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media

Public NotInheritable Class pageOrder
    Inherits Page

    ''' <summary>
    ''' Declared WithEvents so that c_order_OrderBuiled runs when this order raises OrderBuiled. It
    ''' stays Nothing until OnNavigatedTo receives an id above zero.
    ''' </summary>
    Private WithEvents c_order As OrderData

    '''''''''''''''''''''''''''''''''''' P A G E   C O N T R O L ''''''''''''''''''''''
    Protected Overrides Async Sub OnNavigatedTo(e As Windows.UI.Xaml.Navigation.NavigationEventArgs)
        ' Восстанавливаем контроль ходов заказов
        MyBase.OnNavigatedTo(e)
        ' Подписываемся на переключение
        AddHandler PageController.NeedSwitch, AddressOf SwitchTo
        ' Вычитываем запрос
        Dim q As Integer = CInt(PageController.GetData("id", "0"))
        ' A missing id falls back to "0", so no order is created and the page stays empty.
        If q > 0 Then
            c_order = New OrderData(q)
            ' Заполняем заказ позициями
            Await c_order.BuildData()
        End If
    End Sub
    ''' <summary>
    ''' Removing the handler here stops a page that is being left from reacting to later switch
    ''' requests.
    ''' </summary>
    Protected Overrides Sub OnNavigatingFrom(e As Windows.UI.Xaml.Navigation.NavigatingCancelEventArgs)
        ' Обновляем контроль
        RemoveHandler PageController.NeedSwitch, AddressOf SwitchTo
    End Sub
    ''' <summary>
    ''' Work is queued on the page's Dispatcher because the Frame and the controls must be touched
    ''' on the UI thread. The RunAsync call is not awaited, so SwitchTo returns at once.
    ''' </summary>
    Private Sub SwitchTo()
        ' Переходим по команде
        Dispatcher.RunAsync(CoreDispatcherPriority.Normal,
            Async Sub()
                ' Текущий заказ
                If PageController.DestinationPage Is GetType(pageOrder) Then
                    ' Только тот же заказ (без заказа - переходим)
                    If CDbl(PageController.GetData("id", "0")) = c_order?.ID Then
                        ' Перезагрузка
                        Await c_order.Reload
                        ' Обновляем интерфейс
                        RefreshOrder()
                    Else
                        ' Иначе - переходим
                        Frame.Navigate(PageController.DestinationPage)
                    End If
                Else
                    ' Любой другой переход
                    Frame.Navigate(PageController.DestinationPage)
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Updates the existing rows instead of clearing them: it drops rows whose entry is gone,
    ''' refreshes the rest, and appends rows for new entries.
    ''' </summary>
    Private Sub RefreshOrder()
        ' Приведение заказа к виду
        LoadCaption()
        ' Сканируем дочерние элементы
        Dim toRemove As New List(Of rowOrderEntry)
        For Each ue As UIElement In pnlEntrys.Children
            If TypeOf ue Is rowOrderEntry Then
                Dim roe As rowOrderEntry = CType(ue, rowOrderEntry)
                If Not c_order.HasEntry(roe.Entry.ID) Then toRemove.Add(roe)
            End If
        Next
        ' Удаляем элементы, которых уже нет в заказе
        For Each roe As rowOrderEntry In toRemove
            pnlEntrys.Children.Remove(roe)
        Next
        ' Обновляем число элементов
        Dim exist As New List(Of Integer)
        ' After the removal loop pnlEntrys is expected to hold only rowOrderEntry children, since
        ' this loop converts each child to that type.
        For Each roe As rowOrderEntry In pnlEntrys.Children
            exist.Add(roe.Entry.ID)
            roe.SetEntry(c_order.GetEntry(roe.Entry.ID))
        Next
        ' Добавляем отсутсвующие
        For Each entry As OrderData.Entry In c_order.Items
            If Not exist.Contains(entry.ID) Then
                Dim row As New rowOrderEntry()
                With row : .SetEntry(entry)
                    ' Rows added here get the small font from 15 entries up, while
                    ' c_order_OrderBuiled uses a threshold above 20.
                    If c_order.Items.Count >= 15 Then
                        ' Нет черты
                        .SetFont(16)
                        .Margin = New Thickness(0, 0, 0, 0)
                    Else
                        .Margin = New Thickness(0, 0, 0, 0)
                    End If
                End With
                pnlEntrys.Children.Add(row)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Keeps the second and third words of a client string made of exactly three space-separated
    ''' words: "A B C" gives "B C". Any other word count gives "".
    ''' </summary>
    Private Function GetClientName() As String
        Dim nameParts() As String = c_order.Client.Split(" ")
        If nameParts.Length = 3 Then
            Return nameParts(1) + " " + nameParts(2)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Hours 0–11 give the morning text, 12–16 the day text and 17–23 the evening text. The name is
    ''' appended under the same three-word rule as GetClientName.
    ''' </summary>
    Private Function GetGreeting() As String
        Dim message As String = ""
        If Date.Now.Hour < 12 Then
            message = "Доброе утро"
        ElseIf Date.Now.Hour >= 12 And Date.Now.Hour < 17 Then
            message = "Добрый день"
        ElseIf Date.Now.Hour >= 17 Then
            message = "Добрый вечер"
        End If

        If c_order IsNot Nothing Then
            Dim nameParts() As String = c_order.Client.Split(" ")
            If nameParts.Length = 3 Then
                message += ", " + nameParts(1) + " " + nameParts(2) + "!"
            Else
                message += "!"
            End If
        Else
            message += "!"
        End If
        Return message
    End Function
    ''' <summary>
    ''' Each entry's Count times Bonuses is rounded before summing. For example, 3 × 0.4 = 1.2
    ''' rounds to 1 and 2 × 0.3 = 0.6 rounds to 1, for a total of 2.
    ''' </summary>
    Private Function GetBonuses() As Double
        Dim res As Double = 0
        For Each e As OrderData.Entry In c_order.Items
            res += Math.Round(e.Count * e.Bonuses)
        Next
        Return res
    End Function
    ''' <summary>
    ''' Fills every caption label from c_order and picks the bubble message. Card 0 means no bonus
    ''' card, and that case gets a greeting or a sign-up pitch.
    ''' </summary>
    Private Sub LoadCaption()
        ' Подготавливаем переменные
        Dim bibigonMessage As String = ""
        Dim bonuses As Double = GetBonuses()
        ' Выводим данные об карте
        If c_order.Card = 0 Then
            ' Без бонусной карты
            lblCardID.Text = "Без бонусной карты"
            lblCardBalance.Text = "пусто"
            ' An empty order gets the greeting. A non-empty order gets the pitch only when it
            ' would earn bonuses.
            If c_order.Items.Count = 0 Then
                bibigonMessage = GetGreeting() + vbNewLine + "Самое время предъявить бонусную карту, чтобы бонусы по Вашему заказу не пропали."
            Else
                If bonuses > 0 Then
                    bibigonMessage = "Если стать участником бонусной программы Надёжный Выбор, можно получить " + Functions.Bals(bonuses) + " по этому заказу и оплачивать ими будущие покупки."
                End If
            End If
        Else
            ' Есть бонусная карта
            If c_order.CardNumber > 0 Then
                lblCardID.Text = c_order.CardNumber.ToString("0")
            Else
                If c_order.ClientPhone <> "" Then
                    ' Keeps the characters at indexes 6–9 of ClientPhone, so the phone needs at
                    ' least ten characters. For "0001112233" the label shows "(***) ***-22-33".
                    Dim phone As String = "(***) ***-" + c_order.ClientPhone.Substring(6, 2) + "-" + c_order.ClientPhone.Substring(8, 2)
                    lblCardID.Text = phone
                Else
                    lblCardID.Text = c_order.Client
                End If
                ' Only a card holder without a card number gets this message.
                bibigonMessage = GetClientName() + ", Вы полноценный участник бонусной программы, но не получили пластиковую карту. Это можно сделать прямо сейчас - скажите об этом продавцу. С ней удобнее!"
            End If
            If c_order.CardBalance > 0 Then
                lblCardBalance.Text = Functions.Bals(c_order.CardBalance)
            Else
                lblCardBalance.Text = "пока пусто"
            End If
        End If
        With lblClient
            .Text = c_order.Client
            ' Client names longer than 70 characters drop from font size 20 to 15 so they fit.
            If .Text.Length > 70 Then .FontSize = 15 Else .FontSize = 20
        End With
        ' The custom format pads the ID to six digits with a dash, so ID 12345 shows as "012-345".
        lblOrder.Text = String.Format("{0:000-000} от {1:d}", c_order.ID, c_order.Date)

        Dim discount As Double = c_order.GetDiscount
        ' A zero or negative discount hides both discount labels.
        If discount <= 0 Then
            discount = 0
            lblDiscoun.Visibility = Windows.UI.Xaml.Visibility.Collapsed
            lblDiscounTitle.Visibility = Windows.UI.Xaml.Visibility.Collapsed
        Else
            lblDiscoun.Text = discount.ToString
            lblDiscoun.Visibility = Windows.UI.Xaml.Visibility.Visible
            lblDiscounTitle.Visibility = Windows.UI.Xaml.Visibility.Visible
        End If
        If bonuses <= 0 Then
            lblBonus.Visibility = Windows.UI.Xaml.Visibility.Collapsed
            lblBonusTitle.Visibility = Windows.UI.Xaml.Visibility.Collapsed
        Else
            lblBonus.Text = "+" + bonuses.ToString
            lblBonus.Visibility = Windows.UI.Xaml.Visibility.Visible
            lblBonusTitle.Visibility = Windows.UI.Xaml.Visibility.Visible
        End If

        lblSum.Text = c_order.GetSum.ToString
        ' With more than three entries any message is dropped, so the bubble is hidden.
        If c_order.Items.Count > 3 Then bibigonMessage = ""
        If bibigonMessage = "" Then
            HideBibigon()
        Else
            SetBibigon(bibigonMessage)
        End If
    End Sub
    Private Sub HideBibigon()
        If picBibigon.Visibility = Windows.UI.Xaml.Visibility.Visible Then
            picBibigon.Visibility = Windows.UI.Xaml.Visibility.Collapsed
        End If
        If gridBibigon.Visibility = Windows.UI.Xaml.Visibility.Visible Then
            gridBibigon.Visibility = Windows.UI.Xaml.Visibility.Collapsed
        End If
    End Sub
    Private Sub SetBibigon(ByVal message As String)
        ' Messages over 100 characters get a smaller font and a wider bubble (27 and 800 instead
        ' of 35 and 500).
        If message.Length > 100 Then
            lblBibigon.FontSize = 27
            gridBibigon.MaxWidth = 800
        Else
            lblBibigon.FontSize = 35
            gridBibigon.MaxWidth = 500
        End If
        lblBibigon.Text = message

        If picBibigon.Visibility = Windows.UI.Xaml.Visibility.Collapsed Then
            picBibigon.Visibility = Windows.UI.Xaml.Visibility.Visible
        End If
        If gridBibigon.Visibility = Windows.UI.Xaml.Visibility.Collapsed Then
            gridBibigon.Visibility = Windows.UI.Xaml.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Runs after BuildData fills the order. It rebuilds the whole list, unlike RefreshOrder, which
    ''' updates the list in place.
    ''' </summary>
    Private Sub c_order_OrderBuiled() Handles c_order.OrderBuiled
        LoadCaption()
        pnlEntrys.Children.Clear()
        For Each row As OrderData.Entry In c_order.Items
            Dim roe As New rowOrderEntry()
            With roe : .SetEntry(row)
                ' Orders with more than 20 entries get a font of 16 and tighter margins so more
                ' rows fit.
                If c_order.Items.Count > 20 Then .SetFont(16) : .Margin = New Thickness(0, 0, 0, 3) Else .Margin = New Thickness(0, 5, 0, 5)
            End With
            pnlEntrys.Children.Add(roe)
        Next
    End Sub
End Class
