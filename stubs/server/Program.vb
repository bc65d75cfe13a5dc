' Stand-in for the outside parties that the program talks to and that can't be had here: its back end
' (?cmd=getConfig, ?cmd=getOrder), the content host (.../content/<file>) and the device portal
' (/api/networking/ipconfig). One HTTP server, on 127.0.0.1:8080 unless given a port, that is also the proxy
' the program is started behind (http_proxy), so that requests for the back-end and content hosts reach it.
' Its answers come from the data folder (data/ beside it unless given one): monitor.xml, orders.xml, content/.
Imports System.IO
Imports System.Net.NetworkInformation
Imports Newtonsoft.Json
Imports Waher.Networking.HTTP

Module Program
    Private c_data As String

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8080)
        c_data = If(args.Length > 1, args(1), Path.Combine(AppContext.BaseDirectory, "data"))
        Dim server As New HttpServer(port)
        server.Register("/api/networking/ipconfig", AddressOf IpConfig)
        server.Register("/services/pos-monitor/", AddressOf Backend)
        For Each file In Directory.GetFiles(Path.Combine(c_data, "content"))
            server.Register("/services/pos-monitor/content/" & Path.GetFileName(file),
                            Sub(req, resp)
                                resp.Write(IO.File.ReadAllBytes(file))
                                resp.SendResponse()
                            End Sub)
        Next
        Console.WriteLine("Listening on port " & port & " with the data in " & c_data)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' The device portal: this machine's network adapters, a wireless one typed "IEEE 802.11".
    ''' </summary>
    Private Sub IpConfig(req As HttpRequest, resp As HttpResponse)
        Dim adapters = From adapter In NetworkInterface.GetAllNetworkInterfaces
                       Select New With {
                           .Description = adapter.Name,
                           .Type = If(adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211, "IEEE 802.11",
                                      adapter.NetworkInterfaceType.ToString),
                           .HardwareAddress = String.Join("-", adapter.GetPhysicalAddress.GetAddressBytes.Select(Function(b) b.ToString("X2")))}
        resp.Write(JsonConvert.SerializeObject(New With {.Adapters = adapters}))
        resp.SendResponse()
    End Sub

    ''' <summary>
    ''' The back end: the monitor's configuration, or an order by its id, in the envelope that the program reads.
    ''' </summary>
    Private Sub Backend(req As HttpRequest, resp As HttpResponse)
        Console.WriteLine(req.Header.QueryString)
        Dim query = req.Header.QueryParameters
        Dim command = query.FirstOrDefault(Function(p) p.Key = "cmd").Value
        Dim id = query.FirstOrDefault(Function(p) p.Key = "id").Value
        Dim errorCode = 0
        Dim description = ""
        Dim content As XElement = Nothing
        If command = "getConfig" Then
            content = XElement.Load(Path.Combine(c_data, "monitor.xml"))
        ElseIf command = "getOrder" Then
            content = XElement.Load(Path.Combine(c_data, "orders.xml")).Elements("order").FirstOrDefault(Function(o) o.@id = id)
            If content Is Nothing Then errorCode = 1 : description = "No order " & id
        Else
            errorCode = 1 : description = "Unknown command " & command
        End If
        resp.Write(<data>
                       <error><%= errorCode %></error>
                       <description><%= description %></description>
                       <date><%= Date.Now.ToString("s") %></date>
                       <data><%= content %></data>
                   </data>.ToString)
        resp.SendResponse()
    End Sub
End Module
