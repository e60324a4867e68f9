' Starts the window program through its own start (App.exe's entry point, VB's application
' framework) and presses its buttons as a user would; the stand-ins of stubs/window answer.
Module WindowTests
    ''' <summary>
    ''' Set once the application's first open form appears, and every test reaches its controls
    ''' through OnForm, which runs work on that form's UI thread.
    ''' </summary>
    Dim form As Form
    ''' <summary>
    ''' Keys that reach the form's KeyDown handler. Tests clear it before each test, and again
    ''' wherever only later keys matter.
    ''' </summary>
    Dim sent As New List(Of Keys)

    ''' <summary>
    ''' Returns 0 when every Test method passes and 1 when any fails, so it can serve as a process
    ''' exit code.
    ''' </summary>
    Function Main() As Integer
        Dim app = Reflection.Assembly.Load("App")
        ' The entry point runs the message loop and returns only after the form closes, so it
        ' needs its own thread. STA is set before Start because Windows Forms needs a
        ' single-threaded apartment and the state cannot change once the thread runs.
        Dim start As New Threading.Thread(Sub() app.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        start.SetApartmentState(Threading.ApartmentState.STA)
        start.Start()
        ' Polls every 100 ms for the first open form. If no form ever opens, this loop never ends.
        While form Is Nothing
            Threading.Thread.Sleep(100)
            If Application.OpenForms.Count > 0 Then form = Application.OpenForms(0)
        End While
        OnForm(Sub()
                   ' KeyPreview lets the form see keys before its focused button does, so keys
                   ' sent while a button has focus still reach the handler below.
                   form.KeyPreview = True
                   AddHandler form.KeyDown, Sub(sender, e)
                                                ' The D0 to Z range drops presses of modifiers alone
                                                ' such as Shift, so Shift+R is stored as one entry
                                                ' whose KeyData is Shift Or R.
                                                If e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.Z Then sent.Add(e.KeyData)
                                            End Sub
               End Sub)
        Dim passed = 0, failed = 0
        ' Every public method whose name starts with Test runs in the order GetMethods returns, so
        ' each test must leave recording stopped and its processes killed for the next one.
        For Each test In GetType(WindowTests).GetMethods()
            If Not test.Name.StartsWith("Test") Then Continue For
            sent.Clear()
            Try
                test.Invoke(Nothing, Nothing)
                passed += 1
                Console.WriteLine("passed " & test.Name)
            Catch ex As Reflection.TargetInvocationException
                failed += 1
                Console.WriteLine("FAILED " & test.Name & ": " & ex.GetBaseException().Message)
            End Try
        Next
        ' Closing the main form ends the message loop, which lets the start thread finish.
        OnForm(Sub() form.Close())
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Sub OnForm(work As Action)
        ' Invoke blocks until work has run on the UI thread, so checks inside it see the state
        ' left by clicks already handled.
        form.Invoke(work)
    End Sub

    Function Button(name As String) As Button
        ' Looks the control up by Name among the form's direct children. A name that is not there
        ' yields Nothing, and the caller then fails on a null reference.
        Return CType(form.Controls(name), Button)
    End Function

    Sub Click(name As String)
        OnForm(Sub() Button(name).PerformClick())
        ' Keys sent without waiting arrive after the click.
        Threading.Thread.Sleep(300)
    End Sub

    Sub Check(isTrue As Boolean, what As String)
        If Not isTrue Then Throw New Exception(what)
    End Sub

    Sub Kill(name As String)
        ' pkill -x matches the whole process name exactly, for example chrome.exe. The sleep gives
        ' the process time to exit before the next click looks for it.
        Process.Start("pkill", "-x " & name).WaitForExit()
        Threading.Thread.Sleep(200)
    End Sub

    Function StandInLog() As String
        ' Waits half a second so processes a click started have logged their lines before the file
        ' is read. A missing file counts as an empty log.
        Threading.Thread.Sleep(500)
        Return If(IO.File.Exists("standins.log"), IO.File.ReadAllText("standins.log"), "")
    End Function

    ' What the stand-ins logged while the button was clicked.
    Function StartedBy(name As String) As String
        Dim before = StandInLog()
        Click(name)
        ' Cutting at the earlier length keeps only the text added during the click. That is
        ' "chrome.exe " plus a line feed when one process started, or "" when none did, provided
        ' the log only grows.
        Return StandInLog().Substring(before.Length)
    End Function

    ' Mono leaves Alt out of the KeyData of the keys SendKeys sends, so Shift+Alt+R arrives as Shift+R.

    Sub TestStartShowsWindowAndTrayIcon()
        OnForm(Sub()
                   Check(form.Text = "Camera" AndAlso form.Visible, "the window Camera is not shown")
                   For Each name In {"btnrecord", "btnzoom", "btnScreen1", "btnscreen2", "white_board", "btnfacecam", "air_server", "btnwhiteboard"}
                       Check(Button(name).Visible, name & " is not shown")
                   Next
                   ' The tray icon is read through a non-public instance property named Camera,
                   ' because it is not one of form.Controls.
                   Dim tray = CType(form.GetType().GetProperty("Camera", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), NotifyIcon)
                   Check(tray.Visible AndAlso tray.Icon IsNot Nothing AndAlso form.Icon IsNot Nothing, "no tray icon")
               End Sub)
    End Sub

    Sub CheckScene(name As String)
        ' Only the named scene button may be red, and every other one must be Silver.
        For Each other In {"btnScreen1", "btnscreen2", "white_board", "btnfacecam", "btnwhiteboard", "air_server"}
            Dim color = Button(other).BackColor
            Check(color = If(other = name, Color.Red, Color.Silver), other & " is " & color.Name)
        Next
    End Sub

    Sub TestSceneButtonsSendTheirKeysAndTurnRed()
        ' Each pair holds a button and the Ctrl+digit key it must send. Note that btnScreen1 sends
        ' Ctrl+2 and btnscreen2 sends Ctrl+1.
        Dim scenes = {("btnScreen1", Keys.Control Or Keys.D2), ("btnscreen2", Keys.Control Or Keys.D1),
                      ("white_board", Keys.Control Or Keys.D3), ("btnfacecam", Keys.Control Or Keys.D4),
                      ("btnwhiteboard", Keys.Control Or Keys.D5)}
        For Each scene In scenes
            sent.Clear()
            Click(scene.Item1)
            OnForm(Sub() CheckScene(scene.Item1))
            Check(sent.Contains(scene.Item2), scene.Item1 & " sent " & String.Join(" ", sent))
        Next
    End Sub

    Sub TestAirServerStartsOnceAndTurnsRed()
        Kill("AirServer.exe")
        Check(StartedBy("air_server") = "AirServer.exe " & vbLf, "AirServer was not started")
        Check(sent.Contains(Keys.Control Or Keys.D1), "Ctrl+1 not sent")
        OnForm(Sub() CheckScene("air_server"))
        ' AirServer still runs from the first click, so this click must add nothing to the log.
        Check(StartedBy("air_server") = "", "AirServer was started again while running")
        Kill("AirServer.exe")
    End Sub

    Sub CheckRecording(isRecording As Boolean)
        OnForm(Sub()
                   Check(Button("btnrecord").Visible = Not isRecording, "Record shown wrong")
                   Check(Button("btnstop_recording").Visible = isRecording AndAlso Button("btnpause").Visible = isRecording, "Stop Recording and Pause shown wrong")
                   If Not isRecording Then Check(Not Button("btnresume").Visible, "Resume shown")
               End Sub)
    End Sub

    Sub TestRecordStartsChromeOnlyWhenNoneRuns()
        Kill("chrome.exe")
        Dim started = StartedBy("btnrecord")
        Check(started = "chrome.exe " & vbLf, "Chrome was not started: " & started)
        ' With no Chrome running, Record sends Shift+S and then Shift+R, in that order.
        Check(sent.SequenceEqual({Keys.Shift Or Keys.S, Keys.Shift Or Keys.R}), "sent " & String.Join(" ", sent))
        CheckRecording(True)
        Click("btnstop_recording")
        sent.Clear()
        ' Chrome still runs from the first click, so nothing starts and only Shift+R is sent.
        Check(StartedBy("btnrecord") = "", "Chrome was started again while running")
        Check(sent.SequenceEqual({Keys.Shift Or Keys.R}), "sent " & String.Join(" ", sent))
        CheckRecording(True)
        Click("btnstop_recording")
        Kill("chrome.exe")
    End Sub

    Sub TestStopRecordingShowsRecordAgain()
        Click("btnrecord")
        sent.Clear()
        Click("btnstop_recording")
        ' Stop sends the same Shift+R as Record, so the key alone cannot tell them apart. Button
        ' visibility is what shows the state.
        Check(sent.SequenceEqual({Keys.Shift Or Keys.R}), "sent " & String.Join(" ", sent))
        CheckRecording(False)
        ' Stopped while paused, Resume goes with Pause.
        Click("btnrecord")
        Click("btnpause")
        Click("btnstop_recording")
        CheckRecording(False)
        Kill("chrome.exe")
    End Sub

    Sub TestPauseAndResumeSwap()
        Click("btnrecord")
        sent.Clear()
        Click("btnpause")
        OnForm(Sub() Check(Not Button("btnpause").Visible AndAlso Button("btnresume").Visible, "Resume not shown"))
        Click("btnresume")
        OnForm(Sub() Check(Button("btnpause").Visible AndAlso Not Button("btnresume").Visible, "Pause not shown"))
        ' Pause and Resume each send Shift+P once.
        Check(sent.SequenceEqual({Keys.Shift Or Keys.P, Keys.Shift Or Keys.P}), "sent " & String.Join(" ", sent))
        Click("btnstop_recording")
        Kill("chrome.exe")
    End Sub

    Sub TestZoomStartsChromeWithTheLinkFile()
        ' The expected arguments are the file's exact text, trailing line feed included if it has
        ' one.
        Dim link = IO.File.ReadAllText("C:/Users/" & Environment.UserName & "/Desktop/zoomlinkbtn.txt")
        Check(StartedBy("btnzoom") = "chrome.exe " & link, "Chrome was not started with the link")
        Kill("chrome.exe")
    End Sub

    Sub TestTrayIconClickBringsTheWindowBack()
        OnForm(Sub()
                   ' The window is minimized first, so the check below proves the icon click set
                   ' it back to Normal.
                   form.WindowState = FormWindowState.Minimized
                   Dim tray = form.GetType().GetProperty("Camera", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
                   ' A click on the tray icon comes to Mono's NotifyIcon as a mouse up, which raises Click.
                   tray.GetType().GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tray, New Object() {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
                   Check(form.WindowState = FormWindowState.Normal, "the window stays " & form.WindowState.ToString())
               End Sub)
    End Sub
End Module

