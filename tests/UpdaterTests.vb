' Drives Form1 as the program shows it. The update tests need the network namespace that tests/run
' makes, where the PC seems to be on the device's network, and the device stand-in on 127.0.0.1:8010.
Public Class UpdaterTests
    Implements IDisposable

    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly startFolder As String = Environment.CurrentDirectory
    Private form As Form1
    Private worker As Threading.Thread
    Private device As DeviceStandIn.Device

    ''' <summary>Shows Form1 from a folder holding the sample update files, less one.</summary>
    Private Sub ShowForm(Optional leaveOut As String = "")
        IO.Directory.CreateDirectory(folder)
        For Each name In {"ta100_0_11.bin", "ta540G.out", "ta539B.out"}
            If name <> leaveOut Then IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), IO.Path.Combine(folder, name))
        Next
        Environment.CurrentDirectory = folder
        form = New Form1()
        form.Show()
        worker = CType(GetType(Form1).GetField("mainThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), Threading.Thread)
    End Sub

    Private Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(60)
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out")
    End Sub

    Private ReadOnly Property Status As String
        Get
            Return form.Controls("lblStatus").Text
        End Get
    End Property

    Private ReadOnly Property UpdateButton As Button
        Get
            Return CType(form.Controls("btnUpdate"), Button)
        End Get
    End Property

    ''' <summary>Presses Update against the stand-in and waits for the worker to end.</summary>
    Private Sub RunUpdate(firmware As String, interfaceVersion As String, Optional fault As String = "")
        device = New DeviceStandIn.Device("TextAny1", firmware, interfaceVersion)
        If fault <> "" Then CallByName(device, fault, CallType.Let, True)
        device.Start("127.0.0.1:8010")
        ' The test runner doesn't hand the updater this assembly's config, so its settings are pointed
        ' at the stand-in here.
        Dim settings = CType(GetType(Form1).Assembly.GetType("TextAnywhereUpdater.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        settings("DeviceAddress") = "127.0.0.1:8010"
        settings("DeviceLinkLocalAddress") = "127.0.0.1:8010"
        ShowForm()
        WaitFor(Function() Status.StartsWith("Welcome"))
        UpdateButton.PerformClick()
        WaitFor(Function() Not worker.IsAlive)
    End Sub

    Private Function Count(request As String) As Integer
        Return device.Received.FindAll(Function(r) r = request).Count
    End Function

    ' With all three update files the updater welcomes and enables Update; with one missing it
    ' says so and disables Update.
    <Theory>
    <InlineData("", "Welcome to the Text Anywhere Update Tool.", True)>
    <InlineData("ta539B.out", "The updater is missing the update file.", False)>
    Public Sub StartChecksTheUpdateFiles(leaveOut As String, firstStatus As String, updateEnabled As Boolean)
        ShowForm(leaveOut)
        WaitFor(Function() Status <> "Label1")
        Assert.StartsWith(firstStatus, Status)
        Assert.Equal(updateEnabled, UpdateButton.Enabled)
    End Sub

    <Fact>
    Public Sub UpdateBringsAnOlderGModuleUpToDate()
        RunUpdate("5.39G100", "100.0.9")
        Assert.Equal(1, Count("POST /mpfsupload"))
        Assert.Equal(1, Count("POST /fwupload"))
        Assert.Equal(1, Count("GET /fwreset"))
        Assert.Equal("5.40G108", device.Firmware)
        Assert.Contains("100.0.11</span>", device.IndexPage)
        Assert.StartsWith("Your Text Anywhere is now up to date.", Status)
    End Sub

    ' An up-to-date device is left alone; a GPS unit is turned away.
    <Theory>
    <InlineData("5.40G108", "100.0.11", "Your Text Anywhere is now up to date.")>
    <InlineData("5.39GPS100", "100.0.9", "This update is not valid for your version of Text Anywhere.")>
    Public Sub UpdateUploadsNothingTo(firmware As String, interfaceVersion As String, finalStatus As String)
        RunUpdate(firmware, interfaceVersion)
        Assert.Equal(0, Count("POST /mpfsupload") + Count("POST /fwupload") + Count("GET /fwreset"))
        Assert.StartsWith(finalStatus, Status)
    End Sub

    ' A refused upload is sent three times and one that fails once; the update then stops on its
    ' error, with no reset.
    <Theory>
    <InlineData("RefuseInterface", "POST /mpfsupload", 3, "Error: Interface Update Failed.")>
    <InlineData("RefuseFirmware", "POST /fwupload", 3, "Error: Update Failed.")>
    <InlineData("FailFirmware", "POST /fwupload", 1, "Error: ")>
    Public Sub FailedUploadStopsWithoutReset(fault As String, upload As String, tries As Integer, finalStatus As String)
        RunUpdate("5.39G100", "100.0.9", fault)
        Assert.Equal(tries, Count(upload))
        Assert.Equal(0, Count("GET /fwreset"))
        Assert.StartsWith(finalStatus, Status)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A worker still waiting for the Update button is aborted as Form1_FormClosing does, but
        ' while the form is there to take the error text that it then writes.
        If worker.IsAlive Then
            worker.Abort()
            WaitFor(Function() Not worker.IsAlive)
        End If
        form.Dispose()
        If device IsNot Nothing Then device.Stop()
        Environment.CurrentDirectory = startFolder
        IO.Directory.Delete(folder, True)
    End Sub
End Class
