' Holds one order whose id is fixed at construction, and loads its header fields and line items
' from the XML that Network.RequestData returns for a "getOrder&id=" request. BuildData runs
' Reload and raises OrderBuiled only when loading succeeded, so listeners can read the fields
' after the event. GetSum and GetDiscount total the current Items, and HasEntry and GetEntry look
' items up by their ID.
Imports System.Xml

Public Class OrderData

    Private c_id As Integer

#Region "Fields"
    Public [Date] As Date
    Public Contract As Integer
    Public Client As String = ""
    Public ClientPhone As String = ""
    Public Card As Integer = 0
    Public CardNumber As Integer = 0
    Public CardBalance As Double = 0
    Public Viber As Integer = 0
    Public Items As New List(Of Entry)
#End Region


    Public Sub New(id As Integer)
        c_id = id
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return c_id
        End Get
    End Property

    Public Event OrderBuiled()

    ''' <summary>
    ''' Each line's discount times count is rounded to 2 places before it is added, and the total is
    ''' rounded again. An empty Items list gives 0.
    ''' </summary>
    Public Function GetDiscount() As Double
        Dim res As Double = 0
        For Each x As Entry In Items
            res += Math.Round(x.Discount * x.Count, 2)
        Next
        Return Math.Round(res, 2)
    End Function

    ''' <summary>
    ''' Works like GetDiscount but uses Price. For example, Price 2.5 and Count 3 add 7.5.
    ''' </summary>
    Public Function GetSum() As Double
        Dim res As Double = 0
        For Each x As Entry In Items
            res += Math.Round(x.Price * x.Count, 2)
        Next
        Return Math.Round(res, 2)
    End Function

    Public Function HasEntry(id As Integer) As Boolean
        For Each x As Entry In Items
            If x.ID = id Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first item with a matching ID, so a duplicate ID hides the later items, and
    ''' returns Nothing when none match.
    ''' </summary>
    Public Function GetEntry(id As Integer) As Entry
        For Each x As Entry In Items
            If x.ID = id Then Return x
        Next
        Return Nothing
    End Function

    Public Class Entry
        ''' <summary>
        ''' Holds the 1-based position in Items, which Reload assigns after construction.
        ''' </summary>
        Public Index As Integer = 0
        Public ID As Integer
        Public Code As Integer
        Public Art As String
        Public Name As String
        Public Count As Double
        Public Ed As String
        Public Price As Double
        Public Discount As Double
        Friend Bonuses As Double

        Public Sub New(el As XmlElement)
            With el
                ID = .GetAttribute("id")
                Code = .GetAttribute("code")
                Art = .GetAttribute("art")
                Name = .GetAttribute("name")
                ' Val reads the leading numeric part of the text and gives 0 for empty or missing
                ' attributes, so these fields never fail to parse.
                Count = Val(.GetAttribute("count"))
                Ed = .GetAttribute("ed")
                Price = Val(.GetAttribute("price"))
                Discount = Val(.GetAttribute("discount"))
                Bonuses = Val(.GetAttribute("bonuses"))
            End With
        End Sub

    End Class

    Public Async Function Reload() As Task(Of Boolean)
        Dim x As Network.RequestedData = Await Network.RequestData("getOrder&id=" & c_id)
        ' Returns False without a response, and every field keeps its previous value.
        If x Is Nothing Then Return False
        With x.Data
            Contract = .Item("order").GetAttribute("contract")
            [Date] = .Item("order").GetAttribute("date")
            Client = .Item("order").GetAttribute("client")
            ClientPhone = .Item("order").GetAttribute("clphone")
            Card = .Item("order").GetAttribute("card")
            CardNumber = .Item("order").GetAttribute("cardnum")
            CardBalance = Val(.Item("order").GetAttribute("cardbalance"))
            Viber = .Item("order").GetAttribute("viber")
            ' Clearing first makes a reload replace the items rather than append to them.
            Items.Clear()
            If .Item("order").HasChildNodes Then
                For Each node As XmlElement In .Item("order").ChildNodes
                    If node.HasAttributes Then
                        ' Items.Count + 1 is evaluated before Add, so the first kept child gets
                        ' Index 1. Children without attributes are skipped and do not use up an
                        ' index.
                        Items.Add(New Entry(node) With {.Index = Items.Count + 1})
                    End If
                Next
            End If
        End With
        Return True
    End Function

    Public Async Function BuildData() As Task(Of Boolean)
        If Await Reload() Then
            RaiseEvent OrderBuiled()
            Return True
        End If
        Return False
    End Function


End Class
