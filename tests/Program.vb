Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the program's default FrmMain on a UI thread of its own, as My.Application would, and lets
' a test call into that thread and wait for what the program shows.
Friend Module Program
    Private ReadOnly uiControl As Control = StartUiThread()

    ' What the program's window procedure threw since the last start; a message loop hands it to
    ' Application.ThreadException.
    Friend Thrown As Exception

    ' Not in the module's constructor: the UI thread reads uiControl, which would wait for it.
    Private Function StartUiThread() As Control
        Dim uiReady As New ManualResetEvent(False)
        Dim made As Control = Nothing
        Dim ui As New Thread(Sub()
                                 made = New Control()
                                 made.Handle.ToString()
                                 AddHandler Application.ThreadException, Sub(sender, e) Thrown = e.Exception
                                 uiReady.Set()
                                 Application.Run()
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        uiReady.WaitOne()
        Return made
    End Function

    Function OnUi(Of T)(work As Func(Of T)) As T
        Return CType(uiControl.Invoke(work), T)
    End Function

    Sub OnUi(work As Action)
        uiControl.Invoke(work)
    End Sub

    ' The program's own default instance, the one that Module1's "With FrmMain" reaches.
    ReadOnly Property Main As FrmMain
        Get
            Return OnUi(Function() Global.LookupEQSL.My.MyProject.Forms.FrmMain)
        End Get
    End Property

    Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            If OnUi(condition) Then Return True
            Thread.Sleep(50)
        End While
        Return OnUi(condition)
    End Function

    ' Starts the program from its default settings and the given list file; busy is how many
    ' connections Logger32 refuses.
    Sub StartProgram(Optional busy As Integer = 0, Optional listFile As String = "")
        Environment.SetEnvironmentVariable("LOGGER32_BUSY", busy.ToString())
        Thrown = Nothing
        OnUi(Sub()
                 Global.LookupEQSL.My.MySettings.Default.Reset()
                 Global.LookupEQSL.My.MySettings.Default.FileName = listFile
                 Global.LookupEQSL.My.MySettings.Default.FileTitle = IO.Path.GetFileName(listFile)
                 Connected = False
                 Logger32TextBoxhWnd = IntPtr.Zero
                 Global.LookupEQSL.My.MyProject.Forms.FrmMain.Show()
             End Sub)
    End Sub

    ' Starts the program with a small list file and waits until Logger32 has accepted it.
    Sub ConnectProgram()
        Dim listFile = IO.Path.Combine(IO.Path.GetTempPath(), "members.txt")
        IO.File.WriteAllLines(listFile, {"DL1XYZ,2019-05-06", "K1ABC,2024-01-02", "W1AW,0000-00-00", "VE3ABCDEFG,2021-03-04"})
        StartProgram(listFile:=listFile)
        Assert.True(WaitFor(Function() Logger32TextBoxhWnd <> IntPtr.Zero))
    End Sub

    ' The open window with this title (Logger32's, or a dialog's), or Nothing; call it on the UI thread.
    Function OpenForm(title As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = title)
    End Function

    Function Logger32Control(name As String) As Control
        Return OnUi(Function() OpenForm("Logger32").Controls.Find(name, True)(0))
    End Function

    ' What a Logger32 user does: type a callsign and press "Look up".
    Sub LookUp(callsign As String)
        OnUi(Sub()
                 Logger32Control("callsign").Text = callsign
                 CType(Logger32Control("Look up"), Button).PerformClick()
             End Sub)
    End Sub

    Sub PostFromLogger32(number As Integer, value As Integer)
        OnUi(Sub()
                 Logger32Control("messageNumber").Text = number.ToString()
                 Logger32Control("messageValue").Text = value.ToString()
                 CType(Logger32Control("Post"), Button).PerformClick()
             End Sub)
    End Sub

    Function Logger32Received() As String()
        Return OnUi(Function() CType(Logger32Control("received"), ListBox).Items.Cast(Of String).ToArray())
    End Function

    ' Raises a control's event as Windows Forms does for a click or a mouse action (OnClick, OnMouseDown, ...).
    Sub Raise(target As Control, onEvent As String, args As EventArgs)
        OnUi(Sub() GetType(Control).GetMethod(onEvent, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, {args}))
    End Sub

    ' Clicks a menu item whose handler shows a modal dialog, answered by AnswerDialog.
    Sub ClickMenuItem(item As ToolStripMenuItem)
        Main.BeginInvoke(Sub() item.PerformClick())
    End Sub

    ' Waits for the dialog titled title, fills it in and presses its accept button.
    Sub AnswerDialog(title As String, fill As Action(Of Form), Optional accept As String = "OK")
        Assert.True(WaitFor(Function() OpenForm(title) IsNot Nothing))
        OnUi(Sub()
                 Dim dialog = OpenForm(title)
                 fill(dialog)
                 dialog.Controls.OfType(Of Button).First(Function(b) b.Text = accept).PerformClick()
             End Sub)
    End Sub

    ' Saves the settings as My.Application does when the program ends, and reads them back as a
    ' new start does, then shows the program again.
    Sub RestartProgram()
        StopProgram()
        OnUi(Sub()
                 Global.LookupEQSL.My.MySettings.Default.Save()
                 Global.LookupEQSL.My.MySettings.Default.Reload()
                 Global.LookupEQSL.My.MyProject.Forms.FrmMain.Show()
             End Sub)
    End Sub

    Sub StopProgram()
        OnUi(Sub() Global.LookupEQSL.My.MyProject.Forms.FrmMain.Close())
    End Sub
End Module
