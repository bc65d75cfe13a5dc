Imports Waher.Networking
Imports Waher.Networking.HTTP
Imports Waher.Networking.Sniffers

Friend Module Network

    ''' <summary>
    ''' Created by StartNetwork, which must run before any request is served.
    ''' </summary>
    Private WithEvents c_TCP As HttpServer

    Public Sub StartNetwork()
        c_TCP = New HttpServer(8887)
        With c_TCP
            .Register("/set", AddressOf SetState)
            .Register("/update", AddressOf SetUpdate)
        End With
    End Sub

    Private Sub SetState(ByVal req As HttpRequest, ByVal resp As HttpResponse)
        Dim doc As Xml.XmlDocument

        ' Stored before the try, so the query is kept even when building the reply fails.
        PageController.DestinationData = req.Header.QueryParameters

        Try
            doc = New Xml.XmlDocument
            ' Fixed XML skeleton, filled below with a fresh GUID, the local time, the raw query
            ' string and a result of 1.
            doc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf &
                        "<data>" & vbCrLf & _
                        vbTab & "<id />" & vbCrLf & _
                        vbTab & "<date />" & vbCrLf & _
                        vbTab & "<query />" & vbCrLf & _
                        vbTab & "<result />" & vbCrLf & _
                        "</data>")

            With doc.Item("data")
                .Item("id").InnerText = Guid.NewGuid.ToString
                .Item("date").InnerText = DateTime.Now.ToString
                .Item("query").InnerText = req.Header.QueryString
                .Item("result").InnerText = 1
            End With

            resp.Write(doc.OuterXml)
            resp.SendResponse()
            doc = Nothing

        Catch ex As Exception
            Try
                ' Reached only when the reply could not be built or sent. The first query
                ' parameter's value, read as an integer, turns the request into an order action,
                ' with an id when positive. With no parameters or a non-numeric value, the data
                ' set above stays.
                Dim ord As Integer = req.Header.QueryParameters.GetValue(0).Value
                If ord > 0 Then
                    PageController.DestinationData = {New KeyValuePair(Of String, String)("act", "order"), New KeyValuePair(Of String, String)("id", ord)}
                Else
                    PageController.DestinationData = {New KeyValuePair(Of String, String)("act", "order")}
                End If
            Catch ex_send As Exception
            End Try
        End Try

        ' Raised after both paths, so listeners read whatever DestinationData ended as.
        RaiseEvent DataChanged()

    End Sub


    Public Function UrlEncode(ByVal src As String) As String
        Return Uri.EscapeDataString(src)
    End Function


    ''' <summary>
    ''' Answers /update with the plain text UPDATEOK and ignores send errors.
    ''' </summary>
    Private Sub SetUpdate(ByVal req As HttpRequest, ByVal resp As HttpResponse)
        Try
            resp.Write("UPDATEOK")
            resp.SendResponse()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Result of RequestData: Error and Description come from the service, and Data holds the
    ''' nested payload element.
    ''' </summary>
    Public Class RequestedData
        Public [Error] As Integer = 0
        Public Description As String = ""
        Public [Date] As Date
        Public Data As Xml.XmlElement
    End Class

    Public Event DataChanged()

    Public Async Function RequestData(ByVal command As String) As Task(Of RequestedData)
        Dim result As New RequestedData
        Dim myRequest As Net.HttpWebRequest
        Dim myResponse As Net.HttpWebResponse
        Dim stream As IO.Stream
        Dim sr As IO.StreamReader
        Dim content As String
        Dim doc As Xml.XmlDocument

        ' The ticks value makes each URL unique so no cache answers it; command is inserted
        ' unescaped.
        myRequest = Net.WebRequest.CreateHttp("http://corp.velledor.pro/services/pos-monitor/?cmd=" & command & "&nocache=" & DateTime.Now.Ticks)

        Try
            myResponse = Await myRequest.GetResponseAsync
        Catch ex As Net.WebException
            ' HttpWebRequest raises WebException for error status codes, so Nothing marks a failed
            ' request and callers must check for it.
            Return Nothing
        End Try
        If myResponse.StatusCode = Net.HttpStatusCode.OK Then
            stream = myResponse.GetResponseStream()
            sr = New IO.StreamReader(stream, System.Text.Encoding.UTF8)
            content = sr.ReadToEnd
            sr.Dispose()
            stream.Dispose()

            doc = New Xml.XmlDocument
            doc.LoadXml(content)

            ' Expects a root data element with error, description, date and data children; a
            ' missing child or a non-integer error throws.
            result.Error = CInt(doc.Item("data").Item("error").InnerText)
            result.Description = doc.Item("data").Item("description").InnerText
            result.Date = doc.Item("data").Item("date").InnerText
            result.Data = doc.Item("data").Item("data")
        Else
            Return Nothing
        End If
        Return result
    End Function

End Module
