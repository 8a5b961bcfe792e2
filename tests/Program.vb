Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the program's default FrmMain on a UI thread of its own, as My.Application would, and lets
' a test call into that thread and wait for what the program shows.
Friend Module Program
    Private ReadOnly uiControl As Control = StartUiThread()

    ' Not in the module's constructor: the UI thread reads uiControl, which would wait for it.
    Private Function StartUiThread() As Control
        Dim uiReady As New ManualResetEvent(False)
        Dim made As Control = Nothing
        Dim ui As New Thread(Sub()
                                 made = New Control()
                                 made.Handle.ToString()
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

    ' Starts the program from its default settings; busy is how many connections Logger32 refuses.
    Sub StartProgram(Optional busy As Integer = 0)
        Environment.SetEnvironmentVariable("LOGGER32_BUSY", busy.ToString())
        OnUi(Sub()
                 Global.LookupEQSL.My.MySettings.Default.Reset()
                 Connected = False
                 Logger32TextBoxhWnd = IntPtr.Zero
                 Global.LookupEQSL.My.MyProject.Forms.FrmMain.Show()
             End Sub)
    End Sub

    Sub StopProgram()
        OnUi(Sub() Global.LookupEQSL.My.MyProject.Forms.FrmMain.Close())
    End Sub
End Module
