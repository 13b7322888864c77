' Runs a one-shot device updater on a background thread. After the user presses the button, the
' thread waits until the PC has a link-local address or one on the device network. It then reads
' the device's status XML and index page over HTTP and parses the firmware version, interface
' version and SSID from them. Depending on those values it uploads the web-page image, a firmware
' image, or both. The Load handler starts the thread, the button click releases it through
' waitForUserOK, and FormClosing clears running and aborts it; all progress reaches the label only
' through setText and setEnabled.
Option Strict On 
Option Explicit On 

Imports System.Text

Public Class Form1

    ''' <summary>
    ''' These delegates match setEnabled and setText so each method can pass itself to
    ''' Control.Invoke when called from the worker thread.
    ''' </summary>
    Public Delegate Sub setEnabledDel(ByVal con As Control, ByVal en As Boolean)
    Public Delegate Sub setTextDel(ByVal con As Control, ByVal txt As String)

    ''' <summary>
    ''' The worker thread is created in Form1_Load and kept here so FormClosing can abort it.
    ''' </summary>
    Private mainThread As Threading.Thread
    ''' <summary>
    ''' FormClosing clears this flag, but only the network-search loop in doThread reads it; later
    ''' steps keep running until the thread is aborted.
    ''' </summary>
    Private running As Boolean = True
    ''' <summary>
    ''' Relative file names resolve against the process's current directory. doThread checks that
    ''' all three images exist before it offers the update, and webText is compared
    ''' case-insensitively with the interface version parsed from the page.
    ''' </summary>
    Private webfile As String = "ta100_0_11.bin"
    Private webText As String = "100.0.11"
    ''' <summary>
    ''' fwtextg is the firmware version treated as up to date for fwfileg, which is uploaded when
    ''' the version contains "G" or when both probes came back as undetected.
    ''' </summary>
    Private fwfileg As String = "ta540G.out"
    Private fwtextg As String = "5.40G108"
    ''' <summary>
    ''' fwfileb and fwtextb serve versions starting with "5.3" or containing "B" that did not take
    ''' the fwfileg branch.
    ''' </summary>
    Private fwfileb As String = "ta539B.out"
    Private fwtextb As String = "5.39B108"

    ''' <summary>
    ''' Only btnUpdate_Click sets this flag; doThread polls it every 250 ms and never resets it, so
    ''' an update can run once per form.
    ''' </summary>
    Private waitForUserOK As Boolean = False

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            running = False
            ' The pause gives the worker a moment to leave its search loop. The empty Catch
            ' ignores any error from stopping the thread, so the form always closes.
            System.Threading.Thread.Sleep(500)
            mainThread.Abort()
            mainThread = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Start is called without an argument, so doThread receives Nothing in obj.
        mainThread = New System.Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf doThread))
        ' As a background thread it does not keep the process alive once the form has closed.
        mainThread.IsBackground = True
        mainThread.Name = "Updater Thread"
        mainThread.Start()
    End Sub

    Public Sub doThread(ByVal obj As Object)
        Dim fileMissing As Integer = 0
        ' Either check marks the files as missing. In that case the button is disabled and the
        ' thread ends without waiting for a click.
        If IO.File.Exists(webfile) = False Or IO.File.Exists(fwfileg) = False Then
            fileMissing = 1
        ElseIf IO.File.Exists(fwfileb) = False Then
            fileMissing = 1
        End If

        If fileMissing = 1 Then
            setText(lblStatus, "The updater is missing the update file.  Please re-download and extract all files into the same folder.")
            setEnabled(btnUpdate, False)
        Else
            setText(lblStatus, "Welcome to the Text Anywhere Update Tool.  Connect to your Text Anywhere WiFi network and press Update to begin.  It is recommended you have a fully charged set of batteries." & vbCrLf & vbCrLf & "IMPORTANT: Your TextAnywhere address may change.  When this update is complete, you will need to remove and re-create any existing bookmarks with the address http://10.10.10.10")

            Try
                ' Polls instead of waiting on an event, so the worker holds its thread here until
                ' the click.
                While waitForUserOK = False
                    System.Threading.Thread.Sleep(250)
                End While

                Dim linklocal As Boolean = False
                Dim network As Boolean = False
                ' Each pass resolves the host's own addresses through DNS. A link-local address or
                ' one in the device network prefix ends the loop; otherwise it retries every two
                ' seconds.
                While running = True
                    For Each tIPAddress As System.Net.IPAddress In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName).AddressList

                        If tIPAddress.ToString.StartsWith("169.") = True Then
                            linklocal = True
                        End If
                        If tIPAddress.ToString.StartsWith("10.10.10.") = True Then
                            network = True
                        End If
                    Next

                    ' When both flags are set, every request below goes to DeviceLinkLocalAddress,
                    ' because each If tests linklocal first.
                    If linklocal = True Or network = True Then
                        setText(lblStatus, "Connected to network.  Checking for Text Anywhere")
                        Exit While
                    Else
                        setText(lblStatus, "Looking for Text Anywhere.  Please connect to the Text Anywhere WiFi Network")
                        System.Threading.Thread.Sleep(2000)
                    End If
                End While

                ' One WebClient is reused for every download, upload and reset request.
                Dim dl As New System.Net.WebClient
                Dim updated As Boolean = False

                If linklocal = True Or network = True Then
                    Dim retries As Integer = 0
                    Dim status As String = ""
                    ' Tries up to three times while the result stays empty. An error whose message
                    ' contains "404" marks the status as "Undetected" at once instead of retrying;
                    ' three other failures leave it empty for the probe below.
                    While status = "" And retries < 3
                        Try
                            If linklocal = True Then
                                status = dl.DownloadString("http://" & My.Settings.DeviceLinkLocalAddress & "/status.xml")
                            ElseIf network = True Then
                                status = dl.DownloadString("http://" & My.Settings.DeviceAddress & "/status.xml")
                            End If
                        Catch ex As Exception
                            If ex.Message.Contains("404") = True Then
                                status = "Undetected"
                                Exit While
                            End If
                            retries = retries + 1
                        End Try
                    End While

                    If status = "" Then
                        ' This probe always uses DeviceAddress. A non-empty reply treats the device
                        ' as undetected. An exception here goes to the outer Catch and is shown as
                        ' "Error: ".
                        If (dl.DownloadString("http://" & My.Settings.DeviceAddress & "/mpfsupload") = "") = False Then
                            status = "Undetected"
                        Else
                            ' The button stays disabled after this exit, so the user has to
                            ' restart the tool to try again.
                            setText(lblStatus, "Error: Unable to detect firmware version.")
                            Exit Sub
                        End If

                    End If

                    setText(lblStatus, "Checking interface version...")

                    ' Uses the same retry pattern as the status request. If all three attempts
                    ' fail, pageText stays empty and pageversion keeps "?".
                    Dim pageText = ""
                    retries = 0
                    While pageText = "" And retries < 3
                        Try
                            If linklocal = True Then
                                pageText = dl.DownloadString("http://" & My.Settings.DeviceLinkLocalAddress & "/index.html")
                            ElseIf network = True Then
                                pageText = dl.DownloadString("http://" & My.Settings.DeviceAddress & "/index.html")
                            End If
                        Catch ex As Exception
                            If ex.Message.Contains("404") = True Then
                                pageText = "Undetected"
                                Exit While
                            End If
                            retries = retries + 1
                        End Try
                    End While

                    Dim version As String = "?"
                    Dim pageversion As String = "?"
                    Dim ssid As String = "?"

                    ' The tags are found by plain string search. 10 and 9 are the lengths of
                    ' "<ssidname>" and "<version>"; for "x<version>ABC</version>" the start is
                    ' 1+9=10 and the length is 13-1-9=3, giving "ABC". An "Undetected" status has
                    ' no tags, so the fields stay "?".
                    If status.IndexOf("<ssidname>") > 0 And status.IndexOf("</ssidname>") > 0 Then
                        ssid = status.Substring(status.IndexOf("<ssidname>") + 10, status.IndexOf("</ssidname>") - status.IndexOf("<ssidname>") - 10)
                    End If
                    If status.IndexOf("<version>") > 0 And status.IndexOf("</version>") > 0 Then
                        version = status.Substring(status.IndexOf("<version>") + 9, status.IndexOf("</version>") - status.IndexOf("<version>") - 9)
                    End If

                    ' pageversion takes the text from the first "100.0" up to the next "</span>"
                    ' after it, so "<span>100.0.7</span>" gives "100.0.7".
                    If pageText.IndexOf("100.0") > 0 And pageText.IndexOf("</span>", pageText.IndexOf("100.0")) > 0 Then
                        pageversion = pageText.Substring(pageText.IndexOf("100.0"), pageText.IndexOf("</span>", pageText.IndexOf("100.0")) - pageText.IndexOf("100.0"))
                    End If

                    setText(lblStatus, "Detected firmware version " & version & ", interface version " & pageversion)

                    ' The expected combination passes silently. Both probes undetected asks
                    ' whether to continue, and any other mismatch asks too; if the user accepts,
                    ' both markers are forced to "Undetected" so the firmware step below takes the
                    ' fwfileg branch.
                    If (ssid.StartsWith("TextAny") = True And pageversion.StartsWith("100.0") = True And version.Contains("G") = True) Then
                        'this is the G module with the correct interface version- do nothing
                    ElseIf (status.Contains("Undetected") = True And pageText.Contains("Undetected") = True) Then
                        If MsgBox("Firmware and webpages not detected.  Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            'Attempt to update anyway
                        Else
                            setText(lblStatus, "Cancelled")
                            Exit Sub
                        End If
                    ElseIf (ssid.StartsWith("TextAny") = False) Or (pageversion.StartsWith("100.0") = False) Or version.Contains("G") = False Then
                        setText(lblStatus, "Error: Unexpected version information -- Detected firmware version " & version & ", interface version " & pageversion & ", SSID " & ssid)
                        ' The message box is shown from the worker thread, not through Invoke, and
                        ' blocks it until answered.
                        If MsgBox("Unexpected version information.  Continue Anyway?  G MODULE ONLY!", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            'Attempt to update anyway
                            status = "Undetected"
                            pageText = "Undetected"
                        Else
                            setText(lblStatus, "Cancelled")
                            Exit Sub
                        End If
                    End If

                    ' A version containing "GPS" stops the run here, before any upload.
                    If version.Contains("GPS") Then
                        setText(lblStatus, "This update is not valid for your version of Text Anywhere.  Please contact support at http://www.device-support.example and ask for a GPS update")
                        Exit Sub
                    ElseIf pageversion.ToUpper = webText.ToUpper Then
                        setText(lblStatus, "The interface is up to date")
                        updated = True
                    Else
                        ' Interface upload: up to three attempts, each judged successful only by
                        ' text in the device's reply. Three failed replies end the run before any
                        ' firmware step.
                        Dim ret() As Byte = New Byte() {}

                        retries = 0
                        Try
                            While retries < 3
                                setText(lblStatus, "Updating user interface.  This may take up to 60 seconds")
                                ' WebClient.UploadFile sends the file as a multipart POST, again on
                                ' each attempt. An exception here goes to the Catch below.
                                If linklocal = True Then
                                    ret = dl.UploadFile("http://" & My.Settings.DeviceLinkLocalAddress & "/mpfsupload", webfile)
                                ElseIf network = True Then
                                    ret = dl.UploadFile("http://" & My.Settings.DeviceAddress & "/mpfsupload", webfile)
                                End If
                                ' The reply bytes are decoded as ASCII before searching for the
                                ' success text.
                                If System.Text.Encoding.ASCII.GetString(ret).Contains("MPFS Update Successful") Then
                                    setText(lblStatus, "Interface Update Successful")
                                    Exit While
                                Else
                                    setText(lblStatus, "Error: Interface Update Failed.  Please retry.  If you continue to have problems, contact support at http://www.device-support.example")
                                End If
                                retries += 1
                            End While
                            ' After a success, Exit While leaves retries below 3, so the run goes
                            ' on to the firmware step; after three failures it equals 3.
                            If retries >= 3 Then Exit Sub
                        Catch ex As Exception
                            setText(lblStatus, "Exception loading web pages: " & ex.Message)
                            Exit Sub
                        End Try

                    End If

                    ' With the forced "Undetected" markers, version is "?" and still lands in this
                    ' branch, so fwfileg is uploaded.
                    If (version.Contains("GPS") = False And version.Contains("G") = True) Or (status.Contains("Undetected") = True And pageText.Contains("Undetected") = True) Then
                        updated = True
                        If version.ToUpper = fwtextg.ToUpper Then
                            setText(lblStatus, "Firmware up to date")
                        Else
                            ' retries counts only unsuccessful replies. An exception skips the
                            ' remaining attempts and goes straight to the Catch below.
                            retries = 0
                            Try
                                While retries < 3
                                    setText(lblStatus, "Updating firmware.  This may take up to 60 seconds.  Do not interrupt this upload")
                                    Dim ret() As Byte = New Byte() {}

                                    If linklocal = True Then
                                        ret = dl.UploadFile("http://" & My.Settings.DeviceLinkLocalAddress & "/fwupload", fwfileg)
                                    ElseIf network = True Then
                                        ret = dl.UploadFile("http://" & My.Settings.DeviceAddress & "/fwupload", fwfileg)
                                    End If
                                    If System.Text.Encoding.ASCII.GetString(ret).Contains("Firmware Upload Successful.") = True Then
                                        setText(lblStatus, "Firmware Update Successful.  Resetting Text Anywhere.  You may need to re-connect to the wireless network.")

                                        ' Any error from the reset request is ignored, so a
                                        ' successful upload still ends with the final up-to-date
                                        ' message.
                                        Try
                                            If linklocal = True Then
                                                dl.OpenRead("http://" & My.Settings.DeviceLinkLocalAddress & "/fwreset").Close()
                                            ElseIf network = True Then
                                                dl.OpenRead("http://" & My.Settings.DeviceAddress & "/fwreset").Close()
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        Exit While
                                    Else
                                        retries = retries + 1
                                        If retries >= 3 Then
                                            setText(lblStatus, "Error: Update Failed.  Please retry.  If you continue to have problems, contact support at http://www.device-support.example")
                                            Exit Sub
                                        End If
                                    End If
                                End While
                            Catch ex As Exception
                                setText(lblStatus, "Error: " & ex.Message)
                                Exit Sub
                            End Try
                        End If

                    ElseIf version.Contains("GPS") = False And (version.StartsWith("5.3") = True Or version.Contains("B")) Then
                        If version.ToUpper = fwtextb.ToUpper Then
                            setText(lblStatus, "Firmware up to date")
                        Else
                            ' The same three-attempt upload and reset as the branch above, but
                            ' with fwfileb.
                            retries = 0
                            Try
                                While retries < 3
                                    setText(lblStatus, "Updating firmware.  This may take up to 60 seconds.  Do not interrupt this upload")

                                    Dim ret() As Byte = New Byte() {}

                                    If linklocal = True Then
                                        ret = dl.UploadFile("http://" & My.Settings.DeviceLinkLocalAddress & "/fwupload", fwfileb)
                                    ElseIf network = True Then
                                        ret = dl.UploadFile("http://" & My.Settings.DeviceAddress & "/fwupload", fwfileb)
                                    End If
                                    If System.Text.Encoding.ASCII.GetString(ret).Contains("Firmware Upload Successful.") = True Then
                                        setText(lblStatus, "Firmware Update Successful.  Resetting Text Anywhere.  You may need to re-connect to the wireless network.")

                                        Try
                                            If linklocal = True Then
                                                dl.OpenRead("http://" & My.Settings.DeviceLinkLocalAddress & "/fwreset").Close()
                                            ElseIf network = True Then
                                                dl.OpenRead("http://" & My.Settings.DeviceAddress & "/fwreset").Close()
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        Exit While
                                    Else
                                        retries = retries + 1
                                        If retries >= 3 Then
                                            setText(lblStatus, "Error: Update Failed.  Please retry.  If you continue to have problems, contact support at http://www.device-support.example")
                                            Exit Sub
                                        End If
                                    End If
                                End While
                            Catch ex As Exception
                                setText(lblStatus, "Error: " & ex.Message)
                                Exit Sub
                            End Try
                        End If

                    End If
                End If

            Catch ex As Exception
                ' This outer handler catches failures not handled by an inner one, such as the DNS
                ' lookup or the mpfsupload probe.
                setText(lblStatus, "Error: " & ex.Message)
                Exit Sub
            End Try

            ' Shown after every path through the Try that did not exit early.
            setText(lblStatus, "Your Text Anywhere is now up to date.  Remove power and batteries from the device to fully restart it." & vbCrLf & vbCrLf & "IMPORTANT: Your browser address may have changed.  The current TextAnywhere address is http://10.10.10.10")
        End If
    End Sub

    ''' <summary>
    ''' Off the UI thread, it re-invokes itself through Control.Invoke, which blocks until the UI
    ''' thread runs the call. That second call sees InvokeRequired false and sets the property.
    ''' </summary>
    Public Sub setEnabled(ByVal con As Control, ByVal en As Boolean)
        If con IsNot Nothing AndAlso con.InvokeRequired = True Then
            Dim d As New setEnabledDel(AddressOf setEnabled)
            con.Invoke(d, New Object() {con, en})
        Else
            con.Enabled = en
        End If
    End Sub

    ''' <summary>
    ''' Uses the same marshalling pattern as setEnabled, for the Text property.
    ''' </summary>
    Public Sub setText(ByVal con As Control, ByVal txt As String)
        If con IsNot Nothing AndAlso con.InvokeRequired = True Then
            Dim d As New setTextDel(AddressOf setText)

            con.Invoke(d, New Object() {con, txt})
        Else
            con.Text = txt

        End If
    End Sub

    ''' <summary>
    ''' Disabling the button stops a second click; setting waitForUserOK releases the worker waiting
    ''' in doThread.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        btnUpdate.Text = "Updating"
        btnUpdate.Enabled = False
        waitForUserOK = True
    End Sub
End Class
