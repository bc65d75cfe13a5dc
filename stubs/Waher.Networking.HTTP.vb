' Stand-in for the Waher.Networking.HTTP server library, which no registry here serves: a small HTTP server over
' System.Net.HttpListener that hands each request for a registered path to its handler.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net

Namespace Waher.Networking.HTTP

    Public Delegate Sub HttpMethodHandler(request As HttpRequest, response As HttpResponse)

    Public Class HttpServer
        Private ReadOnly c_listener As New HttpListener
        Private ReadOnly c_resources As New ConcurrentDictionary(Of String, HttpMethodHandler)

        ''' <summary>
        ''' Listens on the port on every address; requests are handled one at a time.
        ''' </summary>
        Public Sub New(port As Integer)
            c_listener.Prefixes.Add("http://+:" & port & "/")
            c_listener.Start()
            Task.Run(AddressOf Listen)
        End Sub

        Public Sub Register(resourceName As String, handler As HttpMethodHandler)
            c_resources(resourceName) = handler
        End Sub

        ''' <summary>
        ''' Requests are served one at a time on this single loop, so a slow handler holds up every
        ''' later request. The Waher server handles connections concurrently.
        ''' </summary>
        Private Sub Listen()
            Do
                Dim context = c_listener.GetContext()
                Dim handler As HttpMethodHandler = Nothing
                Try
                    If c_resources.TryGetValue(context.Request.Url.AbsolutePath, handler) Then
                        handler(New HttpRequest(context.Request.Url.Query.TrimStart("?"c)), New HttpResponse(context.Response))
                    Else
                        context.Response.StatusCode = 404
                    End If
                Catch ex As Exception
                    Console.Error.WriteLine(ex)
                End Try
                context.Response.Close()
            Loop
        End Sub
    End Class

    Public Class HttpRequest
        Friend Sub New(query As String)
            Header = New HttpRequestHeader(query)
        End Sub

        Public ReadOnly Property Header As HttpRequestHeader
    End Class

    Public Class HttpRequestHeader
        Friend Sub New(query As String)
            QueryString = query
            QueryParameters = (From part In query.Split("&"c) Where part <> ""
                               Let pair = part.Split("="c, 2)
                               Select New KeyValuePair(Of String, String)(pair(0), If(pair.Length > 1, pair(1), ""))).ToArray
        End Sub

        ''' <summary>The query without its "?".</summary>
        Public ReadOnly Property QueryString As String

        ''' <summary>The query's parameters in order, their values left escaped.</summary>
        Public ReadOnly Property QueryParameters As KeyValuePair(Of String, String)()
    End Class

    Public Class HttpResponse
        Private ReadOnly c_response As HttpListenerResponse
        Private ReadOnly c_body As New MemoryStream

        Friend Sub New(response As HttpListenerResponse)
            c_response = response
        End Sub

        Public Sub Write(data As String)
            Write(Text.Encoding.UTF8.GetBytes(data))
        End Sub

        Public Sub Write(data As Byte())
            c_body.Write(data, 0, data.Length)
        End Sub

        Public Sub SendResponse()
            c_response.ContentLength64 = c_body.Length
            c_body.WriteTo(c_response.OutputStream)
            c_response.Close()
        End Sub
    End Class

End Namespace
