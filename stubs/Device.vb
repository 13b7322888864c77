' Stand-in for a Text Anywhere WiFi device, which can't be had here: a small HTTP server on
' System.Net.HttpListener answering the requests that the updater sends, with the device's state
' (SSID, firmware version, interface page) held in memory.
'
' mono DeviceStandIn.exe 127.0.0.1:8010 SSID [FIRMWARE [INTERFACE]] [--refuse-firmware]
' An empty or missing FIRMWARE or INTERFACE makes status.xml or index.html answer 404.
Public Class Device
    Public Ssid As String
    Public Firmware As String
    Public IndexPage As String
    Public PendingFirmware As String
    Public RefuseInterface As Boolean
    Public RefuseFirmware As Boolean
    ''' <summary>Answers a firmware upload with a server error, on which WebClient throws.</summary>
    Public FailFirmware As Boolean
    ''' <summary>Each request received, as "METHOD /path".</summary>
    Public ReadOnly Received As New List(Of String)
    Private ReadOnly listener As New Net.HttpListener

    Public Sub New(ssid As String, firmware As String, interfaceVersion As String)
        Me.Ssid = ssid
        Me.Firmware = firmware
        If interfaceVersion <> "" Then IndexPage = "<html><body>Interface version <span>" & interfaceVersion & "</span></body></html>"
    End Sub

    Public Sub Start(address As String)
        listener.Prefixes.Add("http://" & address & "/")
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim ctx As Net.HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim request = ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath
            SyncLock Received
                Received.Add(request)
            End SyncLock
            Console.WriteLine(request)
            Dim reply As String = Nothing
            Select Case request
                Case "GET /status.xml"
                    If Firmware <> "" Then reply = "<?xml version=""1.0""?>" & vbCrLf & "<response><ssidname>" & Ssid & "</ssidname><version>" & Firmware & "</version></response>"
                Case "GET /index.html"
                    reply = IndexPage
                Case "GET /mpfsupload"
                    reply = "<html><body><form method=""post"" enctype=""multipart/form-data""><input type=""file"" name=""i""><input type=""submit"" value=""Upload""></form></body></html>"
                Case "POST /mpfsupload"
                    Dim page = UploadedFile(ctx.Request)
                    Dim accepted = page <> "" And Not RefuseInterface
                    If accepted Then IndexPage = page
                    reply = If(accepted, "MPFS Update Successful", "MPFS Update Failed")
                Case "POST /fwupload"
                    Dim image = UploadedFile(ctx.Request)
                    If FailFirmware Then ctx.Response.StatusCode = 500
                    Dim accepted = image <> "" And Not RefuseFirmware And Not FailFirmware
                    If accepted Then PendingFirmware = image
                    reply = If(accepted, "Firmware Upload Successful.", "Firmware Upload Failed")
                Case "GET /fwreset"
                    If PendingFirmware IsNot Nothing Then Firmware = PendingFirmware.Trim()
                    PendingFirmware = Nothing
                    reply = "Resetting"
            End Select
            If reply Is Nothing Then
                ctx.Response.StatusCode = 404
                reply = "Not Found"
            End If
            Dim body = Text.Encoding.ASCII.GetBytes(reply)
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        End While
    End Sub

    ''' <summary>The file part of a multipart/form-data body, as WebClient.UploadFile sends it.</summary>
    Private Shared Function UploadedFile(request As Net.HttpListenerRequest) As String
        Dim bytes As New IO.MemoryStream
        request.InputStream.CopyTo(bytes)
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        Dim body = latin1.GetString(bytes.ToArray())
        Dim boundary = request.ContentType.Substring(request.ContentType.IndexOf("boundary=") + 9).Trim(""""c)
        Dim start = body.IndexOf(vbCrLf & vbCrLf) + 4
        Dim finish = body.IndexOf(vbCrLf & "--" & boundary, start)
        If start < 4 Or finish < 0 Then Return ""
        Return body.Substring(start, finish - start)
    End Function

    Public Shared Sub Main(args As String())
        Dim refuse = Array.IndexOf(args, "--refuse-firmware") >= 0
        args = Array.FindAll(args, Function(a) a <> "--refuse-firmware")
        Dim device As New Device(args(1), If(args.Length > 2, args(2), ""), If(args.Length > 3, args(3), ""))
        device.RefuseFirmware = refuse
        device.Start(args(0))
        Console.WriteLine("Device stand-in on http://" & args(0) & "/; Ctrl+C ends it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
