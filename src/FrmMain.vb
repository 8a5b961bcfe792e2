' A small always-on-top window that links to a logging program through registered Windows
' messages, picks a callsign out of the record text it receives, and looks that callsign up in a
' comma-separated list file. The timer and WndProc share the handshake. The timer finds the logger
' window and posts a connect request. WndProc handles the accept or reject reply, and on a reject
' it re-arms the timer to try the next registered message name. After connecting, text arriving in
' RichTextBox1 is parsed for the callsign, and message 109 starts the file lookup, whose result is
' shown in Label5 and Label4 and can be sent back as a field to the logger's text box.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net
Public Class FrmMain
    ''' <summary>
    ''' Last field string built by SendToLogger32; it keeps its value between calls.
    ''' </summary>
    Dim adifText As String
    ''' <summary>
    ''' Set by LookupCallsign when a list line matched strCall, and read later by Label4_Click.
    ''' </summary>
    Dim foundFlag As Boolean
    ''' <summary>
    ''' Grab point inside Label8, in label coordinates, used while dragging the form.
    ''' </summary>
    Dim mousePoint As Point
    ''' <summary>
    ''' Every message still reaches MyBase.WndProc at the end. Only messages whose ID equals L32Msg,
    ''' the currently registered message, are inspected, with WParam as the command code and LParam
    ''' as its argument.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        'Override WndProc function
        'Capture messages sent to window
        If m.Msg = L32Msg Then
            Select Case m.WParam
                Case 0 'Connection msg
                    ' A connect reply with LParam 0 is a rejection. The timer is re-armed with the
                    ' short rejectRetry interval, and Timer_Tick, seeing that this is not
                    ' isLogger32There, moves on to the next registered message name.
                    If m.LParam = 0 Then
                        Connected = False
                        'Logger32 rejected registered message
                        'Try another message in 200msec
                        Timer.Interval = rejectRetry
                        Timer.Enabled = True
                    Else
                        ' On acceptance the handle of RichTextBox1 is posted with code 2, and code
                        ' 3 asks for the remote text box handle, which comes back as a code 3
                        ' message below; Command1 checks that handle before sending.
                        Connected = True
                        Label8.BackColor = Color.LightGreen
                        'Get Logger32 text box handle
                        PostMessage(L32hWnd, L32Msg, 2, RichTextBox1.Handle)
                        PostMessage(L32hWnd, L32Msg, 3, 0)
                    End If
                Case 1 'Dis-connection msg

                Case 3 'Get Logger32 text box handle
                    Logger32TextBoxhWnd = m.LParam
                Case 99
                    ' LParam is shown as the radio number.
                    RadioInUse = "Using Radio " & CInt(m.LParam)
                Case 100

                Case 101

                Case 105
                    Label3.Text = "Received message 105"
                Case 109
                    ' Code 109 runs the lookup on the callsign last parsed from RichTextBox1, then
                    ' hands focus back to the logger window.
                    LookupCallsign()
                    AppActivate("Logger32")
            End Select
        End If
        MyBase.WndProc(m)
    End Sub

    Private Sub Command1_Click(eventSender As Object, eventArgs As EventArgs) Handles Command1.Click
        Dim TextToSend As String
        TextToSend = sndText.Text
        ' Text is sent only when there is something to send and the remote text box handle has
        ' arrived through code 3; focus returns to the logger either way.
        If Len(TextToSend) > 0 And Logger32TextBoxhWnd <> 0 Then
            SendMessage(Logger32TextBoxhWnd, 12, 0, TextToSend)
        End If
        AppActivate("Logger32")
    End Sub
    Private Sub Command2_Click(eventSender As Object, eventArgs As EventArgs) Handles Command2.Click
        ' Same codes as Command5, but with argument 1 instead of 0.
        PostMessage(L32hWnd, L32Msg, 25, 1)
        PostMessage(L32hWnd, L32Msg, 26, 1)
        AppActivate("Logger32")
    End Sub
    Private Sub Command3_Click(eventSender As Object, eventArgs As EventArgs) Handles Command3.Click
        PostMessage(L32hWnd, L32Msg, 12, 0) 'Ask L32 to take control
        AppActivate("Logger32")
    End Sub
    Private Sub Command4_Click(eventSender As Object, eventArgs As EventArgs) Handles Command4.Click
        PostMessage(L32hWnd, L32Msg, 11, 0) 'Ask L32 to release control
        AppActivate("Logger32")
    End Sub
    Private Sub Command5_Click(eventSender As Object, eventArgs As EventArgs) Handles Command5.Click
        PostMessage(L32hWnd, L32Msg, 25, 0)  'Set FSK line low
        PostMessage(L32hWnd, L32Msg, 26, 0)  'Set PTT line low
        AppActivate("Logger32")
    End Sub
    Private Sub FrmMain_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
        Me.TopMost = True
        ' GhW holds this form's handle, which Timer_Tick passes as LParam in each connect request
        ' so replies come back to WndProc.
        GhW = Me.Handle
        Timer.Enabled = False
        ' Timer_Tick tells its two modes apart by the interval alone, so these two values must
        ' differ: 200 is the retry delay after a rejection, and 5000 marks the search for the
        ' logger window.
        rejectRetry = 200
        isLogger32There = 5000
        connectToLogger32()
        ' The list path and name are read back from TextBox1 and TextBox2, which
        ' ToolStripMenuItem2 fills; an empty name shows a prompt instead of a title.
        FileName = TextBox1.Text
        FileTitle = TextBox2.Text
        If FileTitle = "" Then
            Label5.Text = "Select text file first"
        Else
            Label5.Text = FileTitle
        End If
        Label4.Text = Label5.Text
        ' Label5 carries the saved font and colors and Label4 copies them; FrmMain_FormClosed
        ' saves them from Label5, so the two labels must stay in step.
        Label5.Font = My.Settings.myFont
        Label5.ForeColor = My.Settings.myForeColor
        Label5.BackColor = My.Settings.myBackColor
        Me.BackColor = Label5.BackColor
        Label4.Font = My.Settings.myFont
        Label4.ForeColor = My.Settings.myForeColor
        Label4.BackColor = My.Settings.myBackColor
        ToolStripMenuItem1.Checked = My.Settings.AutoTransfer
        Label8.Font = My.Settings.TitlebarFont
        COMMENTToolStripMenuItem.Checked = My.Settings.Comment
        QSLMSGToolStripMenuItem.Checked = My.Settings.QSLMSG
        USER1ToolStripMenuItem.Checked = My.Settings.User1
        USER2ToolStripMenuItem.Checked = My.Settings.User2
        USER3ToolStripMenuItem.Checked = My.Settings.User3
        ' Runs after the fonts are applied, so the layout measures the final text size.
        SizeAdjust()
    End Sub

    Private Sub FrmMain_FormClosed(eventSender As Object, eventArgs As FormClosedEventArgs) Handles Me.FormClosed
        ' A code 4 message is sent synchronously, and only while connected.
        If Connected Then
            SendMessage(L32hWnd, L32Msg, 4, "0")
        End If
        If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
        'Save the font and colors
        My.Settings.myFont = Label5.Font
        My.Settings.myForeColor = Label5.ForeColor
        My.Settings.myBackColor = Label5.BackColor
        My.Settings.AutoTransfer = ToolStripMenuItem1.Checked
        My.Settings.TitlebarFont = Label8.Font
        My.Settings.Comment = COMMENTToolStripMenuItem.Checked
        My.Settings.QSLMSG = QSLMSGToolStripMenuItem.Checked
        My.Settings.User1 = USER1ToolStripMenuItem.Checked
        My.Settings.User2 = USER2ToolStripMenuItem.Checked
        My.Settings.User3 = USER3ToolStripMenuItem.Checked
    End Sub


    ''' <summary>
    ''' Each branch posts a connect request (code 1, this form's handle) under one registered
    ''' message name. The If chain compares L32Msg with fresh RegisterWindowMessage results, which
    ''' return the same ID for the same string, to learn which name was tried last. For example,
    ''' after the second name is rejected, the chain matches that branch and posts under the third.
    ''' </summary>
    Private Sub Timer_Tick(eventSender As Object, eventArgs As EventArgs) Handles Timer.Tick
        'Process timer event
        If Timer.Interval = isLogger32There Then
            L32hWnd = FindWindow(vbNullString, "Logger32")
            ' While the window is missing, the sub leaves before the final disable, so the timer
            ' keeps polling at its current interval.
            If L32hWnd = 0 Then Exit Sub  'No Logger32
            Label6.Text = "Found Logger32 "
            Timer.Enabled = False
            L32Msg = RegisterWindowMessage("Logger32 1")
            tBuffer = "Logger32 1"
            PostMessage(L32hWnd, L32Msg, 1, GhW)
        ElseIf L32Msg = RegisterWindowMessage("Logger32 1") Then
            'Logger32 is there but rejected registered message
            'Try the next one
            tBuffer = "Logger32 2"
            L32Msg = RegisterWindowMessage("Logger32 2")
            PostMessage(L32hWnd, L32Msg, 1, GhW)
            Label2.Text = "Attempting with Logger32 2"
        ElseIf L32Msg = RegisterWindowMessage("Logger32 2") Then
            'Logger32 is there but rejected registered message
            'Try the next one
            tBuffer = "Logger32 3"
            L32Msg = RegisterWindowMessage("Logger32 3")
            PostMessage(L32hWnd, L32Msg, 1, GhW)
            Label2.Text = "Attempting with Logger32 3"
        ElseIf L32Msg = RegisterWindowMessage("Logger32 3") Then
            'Logger32 is there but rejected registered message
            'Try the next one
            tBuffer = "Logger32 4"
            L32Msg = RegisterWindowMessage("Logger32 4")
            PostMessage(L32hWnd, L32Msg, 1, GhW)
            Label2.Text = "Attempting with Logger32 4"
        ElseIf L32Msg = RegisterWindowMessage("Logger32 4") Then
            'Logger32 is there but rejected registered message
            'Try the next one
            tBuffer = "Logger32 5"
            L32Msg = RegisterWindowMessage("Logger32 5")
            PostMessage(L32hWnd, L32Msg, 1, GhW)
            Label2.Text = "Attempting with Logger32 5"
        ElseIf L32Msg = RegisterWindowMessage("Logger32 5") Then
            'Logger32 is there but rejected registered message
            'No more tries available
            Timer.Enabled = False
            MsgBox("Unable to connect to Logger32.  I tried 5 different registered messages and all were rejected", MsgBoxStyle.OkOnly, "Too busy")
            Label6.Text = "Connection failed.  Too busy"
            Label2.Text = "Failed to connect"
        End If
        ' Every tick that reaches this point turns the timer off; only a rejection in WndProc
        ' turns it back on.
        Timer.Enabled = False
    End Sub
    ''' <summary>
    ''' Scans the list file line by line, expecting the callsign before the first comma and a value
    ''' after it; the callsign must match the first field exactly.
    ''' </summary>
    Private Sub LookupCallsign()
        foundFlag = False
        ' Without a list file (none chosen yet, or moved away) there is nothing to look up in.
        If Not File.Exists(FileName) Then Exit Sub
        Using sr As New StreamReader(FileName, System.Text.Encoding.Default)
            While sr.Peek() > -1
                strLine = sr.ReadLine
                strSplitArray = Split(strLine, ",")
                ' A match fills the labels with the second field. Without auto-transfer, or with
                ' the all-zero value, scanning goes on, so a later line for the same callsign
                ' overwrites the labels.
                If strSplitArray(0) = strCall Then
                    foundFlag = True
                    Label8.Text = strCall
                    Label5.Text = strSplitArray(1)
                    Label4.Text = strSplitArray(1)
                    ' With auto-transfer on, the first matching line whose value is not all zeros
                    ' is sent to the logger and ends the scan.
                    If ToolStripMenuItem1.Checked And strSplitArray(1) <> "0000-00-00" Then
                        SendToLogger32()
                        Exit While
                    End If
                End If
            End While
            ' foundFlag stays False only when no line matched.
            If foundFlag = False Then
                Label8.Text = strCall
                Label5.Text = "not eQSL user"
                Label4.Text = "not eQSL user"
                SizeAdjust()
            End If
            sr.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Builds one field in the tag form &lt;NAME:length&gt;data, where length counts the characters
    ''' of "eQSL " plus Label5's text. For example, a 10-character value gives data 15 characters
    ''' long, so the text sent is &lt;COMMENT:15&gt;eQSL followed by that value. The field name
    ''' comes from the first checked menu item; if none is checked, adifText keeps its previous
    ''' value.
    ''' </summary>
    Private Sub SendToLogger32()
        If COMMENTToolStripMenuItem.Checked = True Then
            adifText = "<COMMENT:" & Len("eQSL " & Label5.Text) & ">" & "eQSL " & Label5.Text
        ElseIf QSLMSGToolStripMenuItem.Checked = True Then
            adifText = "<QSLMSG:" & Len("eQSL " & Label5.Text) & ">" & "eQSL " & Label5.Text
        ElseIf USER1ToolStripMenuItem.Checked = True Then
            adifText = "<USER_1:" & Len("eQSL " & Label5.Text) & ">" & "eQSL " & Label5.Text
        ElseIf USER2ToolStripMenuItem.Checked = True Then
            adifText = "<USER_2:" & Len("eQSL " & Label5.Text) & ">" & "eQSL " & Label5.Text
        ElseIf USER3ToolStripMenuItem.Checked = True Then
            adifText = "<USER_3:" & Len("eQSL " & Label5.Text) & ">" & "eQSL " & Label5.Text
        End If
        ' The string goes to the remote text box handle obtained through code 3.
        SendMessage(Logger32TextBoxhWnd, 12, 0, adifText)
    End Sub
    Sub SizeAdjust()
        ' Label5 is AutoSize, so its size measures the current text. Label4 copies that width with
        ' a floor of 150, and Label8 and the form match Label4.
        Label4.Width = Label5.Width
        If Label4.Width < 150 Then Label4.Width = 150
        Label4.Height = Label5.Height + 10
        Label8.Width = Label4.Width
        ' The form's width follows Label4, and its height stacks Label8 over Label4.
        Me.Width = Label4.Width
        Me.Height = Label8.Height + Label4.Height
    End Sub
    ''' <summary>
    ''' Label8 works as a drag handle: mouse down records the grab point inside the label, and each
    ''' later move with the left button held shifts the form.
    ''' </summary>
    Private Sub Label8_MouseDown(sender As Object, e As MouseEventArgs) Handles Label8.MouseDown
        If (e.Button And Windows.Forms.MouseButtons.Left) = Windows.Forms.MouseButtons.Left Then
            mousePoint = New Point(e.X, e.Y)
        End If
    End Sub
    Private Sub Label8_MouseMove(sender As Object, e As MouseEventArgs) Handles Label8.MouseMove
        If (e.Button And Windows.Forms.MouseButtons.Left) = Windows.Forms.MouseButtons.Left Then
            ' Because the label moves with the form, e.X minus mousePoint.X is the motion since
            ' the last move. For example, grabbed at X 40 with the pointer now at X 45, the form
            ' moves 5 pixels right.
            Me.Location = New Point(Me.Location.X + e.X - mousePoint.X, Me.Location.Y + e.Y - mousePoint.Y)
        End If
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A text of exactly &lt;EOR&gt; resets the display to the list file's title; any other
    ''' non-empty text is searched for the callsign tag.
    ''' </summary>
    Private Sub RichTextBox1_TextChanged(sender As Object, e As EventArgs) Handles RichTextBox1.TextChanged
        If RichTextBox1.Text = "<EOR>" Then
            Label8.Text = "LookupEQSL"
            TextBox3.Text = ""
            Label5.Text = FileTitle
            Label4.Text = FileTitle
            SizeAdjust()
            Exit Sub
        End If
        If RichTextBox1.Text = "" Then
            Exit Sub
        End If
        ' Keeps the caret at the end of the text.
        RichTextBox1.SelectionStart = Len(RichTextBox1.Text)
        ' InStr is 1-based and returns 0 when the tag is absent, which the If treats as False,
        ' leaving strCall unchanged.
        posCall = InStr(RichTextBox1.Text, "<CALL:")
        If posCall Then
            ' A > right after one digit means a one-digit length; otherwise two digits are read.
            ' For example, <CALL:4>ABCD gives posCall 1, a > at position 8, lenCall 4 and strCall
            ' ABCD from position 9. By contrast, <CALL:10> reads 10 from positions 7 and 8, and
            ' the call starts at position 10.
            If Mid(RichTextBox1.Text, posCall + 7, 1) = ">" Then ' One digit length of the call
                lenCall = Val(Mid(RichTextBox1.Text, posCall + 6, 1))
                strCall = Mid(RichTextBox1.Text, posCall + 8, lenCall)
            Else
                lenCall = Val(Mid(RichTextBox1.Text, posCall + 6, 2))
                strCall = Mid(RichTextBox1.Text, posCall + 9, lenCall)
            End If
        End If
    End Sub

    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem2.Click
        ' Cancelling changes nothing. Otherwise the full path goes to TextBox1 and the bare name
        ' to TextBox2, the boxes Load reads at startup.
        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        FileName = OpenFileDialog1.FileName
        TextBox1.Text = FileName
        FileTitle = IO.Path.GetFileName(FileName)
        TextBox2.Text = FileTitle
        Label5.Text = FileTitle
        Label4.Text = FileTitle
        SizeAdjust()
    End Sub

    Private Sub ToolStripMenuItem4_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem4.Click
        ' The dialog is preset to the current font and its result is not checked; Label4 follows
        ' Label5, and SizeAdjust re-measures for the new font.
        FontDialog1.Font = Label5.Font
        FontDialog1.ShowDialog()
        Label5.Font = FontDialog1.Font
        Label4.Font = FontDialog1.Font
        SizeAdjust()
    End Sub

    Private Sub ToolStripMenuItem5_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem5.Click
        ' As with the font, Label4 mirrors Label5's color.
        ColorDialog1.Color = Label5.ForeColor
        ColorDialog1.ShowDialog()
        Label5.ForeColor = ColorDialog1.Color
        Label4.ForeColor = ColorDialog1.Color
    End Sub

    Private Sub ToolStripMenuItem6_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem6.Click
        ColorDialog2.Color = Label5.BackColor
        ColorDialog2.ShowDialog()
        Label5.BackColor = ColorDialog2.Color
        Label4.BackColor = ColorDialog2.Color
        ' The form background is kept equal to Label5's, as Load also does.
        Me.BackColor = Label5.BackColor
    End Sub

    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        ' Downloads the member list to a file the user picks, suggesting the list's file name. The
        ' download is synchronous, and the saved file is not used for lookups until it is chosen
        ' through ToolStripMenuItem2.
        Dim saveFile1 As New SaveFileDialog()
        saveFile1.FileName = "AGMemberListDated.txt"
        If saveFile1.ShowDialog() = DialogResult.OK Then
            Dim WebClient As New WebClient
            WebClient.DownloadFile("http://www.eqsl.cc/qslcard/DownloadedFiles/AGMemberListDated.txt", saveFile1.FileName)
        End If
    End Sub

    Private Sub FrmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
    End Sub

    Private Sub ToolStripMenuItem8_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem8.Click
        FontDialog2.Font = Label8.Font
        ' Limits the title font to sizes 9 through 15 in the dialog.
        FontDialog2.MaxSize = 15
        FontDialog2.MinSize = 9
        FontDialog2.ShowDialog()
        Label8.Font = FontDialog2.Font
    End Sub


    ''' <summary>
    ''' Manual transfer: once a list has been chosen, clicking Label4 sends the last lookup result
    ''' under the same rule as auto-transfer, which is a match whose value is not all zeros.
    ''' </summary>
    Private Sub Label4_Click(sender As Object, e As EventArgs) Handles Label4.Click
        If FileTitle = "" Then
            Exit Sub
        End If
        If foundFlag AndAlso Label5.Text <> "0000-00-00" Then SendToLogger32()
    End Sub

    ''' <summary>
    ''' Each field menu item unchecks the other four and checks itself, so exactly one is checked
    ''' after any click; SendToLogger32's If chain picks the field name from this.
    ''' </summary>
    Private Sub COMMENTToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles COMMENTToolStripMenuItem.Click
        QSLMSGToolStripMenuItem.Checked = False
        USER1ToolStripMenuItem.Checked = False
        USER2ToolStripMenuItem.Checked = False
        USER3ToolStripMenuItem.Checked = False
        COMMENTToolStripMenuItem.Checked = True
    End Sub

    Private Sub QSLMSGToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QSLMSGToolStripMenuItem.Click
        COMMENTToolStripMenuItem.Checked = False
        USER1ToolStripMenuItem.Checked = False
        USER2ToolStripMenuItem.Checked = False
        USER3ToolStripMenuItem.Checked = False
        QSLMSGToolStripMenuItem.Checked = True
    End Sub

    Private Sub USER1ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles USER1ToolStripMenuItem.Click
        COMMENTToolStripMenuItem.Checked = False
        QSLMSGToolStripMenuItem.Checked = False
        USER2ToolStripMenuItem.Checked = False
        USER3ToolStripMenuItem.Checked = False
        USER1ToolStripMenuItem.Checked = True
    End Sub

    Private Sub USER2ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles USER2ToolStripMenuItem.Click
        COMMENTToolStripMenuItem.Checked = False
        QSLMSGToolStripMenuItem.Checked = False
        USER1ToolStripMenuItem.Checked = False
        USER3ToolStripMenuItem.Checked = False
        USER2ToolStripMenuItem.Checked = True
    End Sub

    Private Sub USER3ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles USER3ToolStripMenuItem.Click
        COMMENTToolStripMenuItem.Checked = False
        QSLMSGToolStripMenuItem.Checked = False
        USER1ToolStripMenuItem.Checked = False
        USER2ToolStripMenuItem.Checked = False
        USER3ToolStripMenuItem.Checked = True
    End Sub

End Class
