' A small control panel drives other desktop programs by sending global keystrokes: six scene
' buttons send Ctrl+digit hotkeys and then highlight the pressed button. Recording buttons send
' Shift+Alt shortcuts to the browser and swap which buttons are visible. The first scene button
' and the record button use isProcessRunning to decide whether to launch the target program before
' sending keys. The link button reads a desktop text file, whose path is built from GetUserName,
' and opens its contents in the browser.
Imports System.Windows.Forms.Application
Imports Microsoft.VisualBasic.CallType
Imports System.Security.Principal
Namespace Camera
Public Class Form1

    Dim p As Process


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' The process check runs before anything else, so the program is started only when no process
    ''' with that name exists. Ctrl+1 is sent in both branches. SendKeys goes to whatever window is
    ''' in front. Right after a launch, that may not be the new window yet.
    ''' </summary>
    Private Sub btnair_server_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles air_server.Click
        'Open AirServer

        If Not isProcessRunning(".", "AirServer.exe") Then
            System.Diagnostics.Process.Start("C:\ProgramData\Microsoft\Windows\Start Menu\Programs\AirServer Universal (x64)\AirServer Universal (x64)")
            My.Computer.Keyboard.SendKeys("^(1)", True)
        Else
            My.Computer.Keyboard.SendKeys("^(1)", True)
        End If

        ' Each of the six scene handlers keeps the same rule: exactly one button is red and the
        ' other five are silver. A new scene button must be added to all six lists.
        air_server.BackColor = Color.Red
        btnscreen2.BackColor = Color.Silver
        white_board.BackColor = Color.Silver
        btnScreen1.BackColor = Color.Silver
        btnfacecam.BackColor = Color.Silver
        btnwhiteboard.BackColor = Color.Silver

    End Sub

    ''' <summary>
    ''' This sends the same Ctrl+1 as the first button, so the two differ only in the launch check
    ''' and in which button turns red.
    ''' </summary>
    Private Sub btnscreen2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnscreen2.Click
        'show Normal

        My.Computer.Keyboard.SendKeys("^(1)", True)

        air_server.BackColor = Color.Silver
        btnscreen2.BackColor = Color.Red
        white_board.BackColor = Color.Silver
        btnScreen1.BackColor = Color.Silver
        btnfacecam.BackColor = Color.Silver
        btnwhiteboard.BackColor = Color.Silver

    End Sub

    Private Sub btnwhite_board_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles white_board.Click
        'start white_board

        My.Computer.Keyboard.SendKeys("^(3)", True)

        air_server.BackColor = Color.Silver
        btnscreen2.BackColor = Color.Silver
        white_board.BackColor = Color.Red
        btnScreen1.BackColor = Color.Silver
        btnfacecam.BackColor = Color.Silver
        btnwhiteboard.BackColor = Color.Silver


    End Sub

    Private Sub btnScreen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScreen1.Click
        'Open Screen1 App

        My.Computer.Keyboard.SendKeys("^(2)", True)

        air_server.BackColor = Color.Silver
        btnscreen2.BackColor = Color.Silver
        white_board.BackColor = Color.Silver
        btnScreen1.BackColor = Color.Red
        btnfacecam.BackColor = Color.Silver
        btnwhiteboard.BackColor = Color.Silver


    End Sub
    Private Sub btnfacecam_Click(sender As Object, e As EventArgs) Handles btnfacecam.Click
        'Face Cam App
        My.Computer.Keyboard.SendKeys("^(4)", True)

        air_server.BackColor = Color.Silver
        btnscreen2.BackColor = Color.Silver
        white_board.BackColor = Color.Silver
        btnScreen1.BackColor = Color.Silver
        btnfacecam.BackColor = Color.Red
        btnwhiteboard.BackColor = Color.Silver

    End Sub
    Private Sub btnwhiteboard_Click(sender As Object, e As EventArgs) Handles btnwhiteboard.Click
        'WhiteBoard App
        My.Computer.Keyboard.SendKeys("^(5)", True)

        air_server.BackColor = Color.Silver
        btnscreen2.BackColor = Color.Silver
        white_board.BackColor = Color.Silver
        btnScreen1.BackColor = Color.Silver
        btnfacecam.BackColor = Color.Silver
        btnwhiteboard.BackColor = Color.Red

    End Sub

    Private Sub Camera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Camera.Click
        Me.WindowState = FormWindowState.Normal
        Me.Activate()

    End Sub

    ''' <summary>
    ''' The fixed pauses give the newly started browser time to take focus. Without them,
    ''' Shift+Alt+S and Shift+Alt+R could reach the previous foreground window. When the browser is
    ''' already running, only the record shortcut is sent.
    ''' </summary>
    Private Sub btnrecord_Click(sender As Object, e As EventArgs) Handles btnrecord.Click
        'AutoRecording On Chrome Browser
        If Not isProcessRunning(".", "chrome.exe") Then
            System.Diagnostics.Process.Start("C:\program files (x86)\Google\Chrome\Application\chrome.exe")
            Threading.Thread.Sleep(1000)

            My.Computer.Keyboard.SendKeys("+%(s)")
            Threading.Thread.Sleep(2000)
            My.Computer.Keyboard.SendKeys("+%(r)")

        Else
            My.Computer.Keyboard.SendKeys("+%(r)")

        End If

        ' Recording state lives only in button visibility. Record hides itself, and Stop and Pause
        ' appear. Resume appears only after Pause.
        btnrecord.Visible = False
        btnstop_recording.Visible = True
        btnpause.Visible = True
    End Sub
    ''' <summary>
    ''' The lookup uses a WMI query with LIKE on the process name, where "." means the local
    ''' machine. Backslashes and single quotes are escaped first, so a'b.exe becomes a\'b.exe inside
    ''' the quoted literal. The result is true when at least one process matches.
    ''' </summary>
    Function isProcessRunning(strComputer, strProcessName)
        Dim strQuery As Object
        strQuery = "Select * from Win32_Process where name like '" & Replace(Replace(strProcessName, "\", "\\"), "'", "\'") & "'"
        Dim objWMIService As Object
        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & strComputer & "\root\cimv2")
        Dim objItems As Object
        objItems = objWMIService.ExecQuery(strQuery)
        If objItems.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub btnstop_recording_Click(sender As Object, e As EventArgs) Handles btnstop_recording.Click
        'Stop Recording On Chrome Browser
        My.Computer.Keyboard.SendKeys("+%(r)")

        ' Stopping returns the buttons to their starting layout with only Record visible,
        ' whichever of Pause or Resume was showing.
        btnstop_recording.Visible = False
        btnpause.Visible = False
        btnresume.Visible = False
        btnrecord.Visible = True
    End Sub

    Private Sub btnpause_Click(sender As Object, e As EventArgs) Handles btnpause.Click
        ' Pause and Resume send the same Shift+Alt+P toggle. Only the visible button tells the
        ' user which state is expected.
        My.Computer.Keyboard.SendKeys("+%(p)")
        btnpause.Visible = False
        btnresume.Visible = True
    End Sub

    Private Sub btnresume_Click(sender As Object, e As EventArgs) Handles btnresume.Click

        My.Computer.Keyboard.SendKeys("+%(p)")

        btnpause.Visible = True
        btnresume.Visible = False
    End Sub
    Public Function GetUserName() As String
        If TypeOf My.User.CurrentPrincipal Is WindowsPrincipal Then

            Dim parts() As String = Split(My.User.Name, "\")
            Dim username As String = parts(1)
            Return username
        Else
            Return My.User.Name

        End If
    End Function
    Private Sub btnzoom_Click(sender As Object, e As EventArgs) Handles btnzoom.Click

        Try
            ' The whole file text becomes the browser's command-line argument. Only an
            ' IOException, such as a missing file, is caught and shown in a message box.
            Dim ZoomTextContent As String = My.Computer.FileSystem.ReadAllText("C:\Users\" & GetUserName() & "\Desktop\zoomlinkbtn.txt")
            System.Diagnostics.Process.Start("chrome.exe", ZoomTextContent)
        Catch ex As IO.IOException
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
End Namespace
