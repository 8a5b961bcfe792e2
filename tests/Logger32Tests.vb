''' <summary>
''' Drives the program against the Logger32 window that the test host opens. The tests check how the
''' connection handshake retries and when it gives up, which numbered messages the buttons and
''' closing the form send, and how other incoming messages are handled. Each test starts the program
''' itself, and Dispose closes the main form afterwards.
''' </summary>
Public Class Logger32Tests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub

    <Fact>
    Public Sub RetriesWithTheNextMessageAfterARefusal()
        ' Two refusals leave the third attempt to be accepted, so the message name in use ends at
        ' "Logger32 3".
        StartProgram(busy:=2)
        Assert.True(WaitFor(Function() Main.Label8.BackColor = Color.LightGreen))
        Assert.Equal("Logger32 3", tBuffer)
        Assert.Equal("Attempting with Logger32 3", OnUi(Function() Main.Label2.Text))
    End Sub

    <Fact>
    Public Sub GivesUpAfterTheFifthRefusal()
        ' Five refusals exhaust the attempts and bring up a modal "Too busy" dialog, which the
        ' test dismisses before checking the failure labels.
        StartProgram(busy:=5)
        AnswerDialog("Too busy", Sub(box) Return)
        Assert.True(WaitFor(Function() Main.Label2.Text = "Failed to connect"))
        Assert.Equal("Connection failed.  Too busy", OnUi(Function() Main.Label6.Text))
        Assert.False(Connected)
    End Sub

    <Fact>
    Public Sub TestButtonsSendToLogger32()
        ConnectProgram()
        OnUi(Sub()
                 Main.sndText.Text = "<NAME:3>Bob"
                 Main.Command1.PerformClick()
                 Main.Command2.PerformClick()
                 Main.Command5.PerformClick()
                 Main.Command3.PerformClick()
                 Main.Command4.PerformClick()
             End Sub)
        Assert.Equal("<NAME:3>Bob", OnUi(Function() Logger32Control("ownTextBox").Text))
        ' Waiting on the last entry covers all five clicks. The text goes into ownTextBox rather
        ' than the received list, so six numbered messages are compared, all under the "Logger32
        ' 1" name of an unrefused connection.
        Assert.True(WaitFor(Function() Logger32Received().Last() = "Logger32 1: 11, 0"))
        Assert.Equal({"Logger32 1: 25, 1", "Logger32 1: 26, 1", "Logger32 1: 25, 0", "Logger32 1: 26, 0", "Logger32 1: 12, 0", "Logger32 1: 11, 0"}, Logger32Received().Skip(Logger32Received().Length - 6))
    End Sub

    <Fact>
    Public Sub HandlesOtherLogger32Messages()
        ConnectProgram()
        PostFromLogger32(99, 2)
        PostFromLogger32(105, 0)
        ' Waiting for 105's label also shows that 99 was handled, because posted messages arrive
        ' in order; 99 with value 2 selects radio 2.
        Assert.True(WaitFor(Function() Main.Label3.Text = "Received message 105"))
        Assert.Equal("Using Radio 2", RadioInUse)
        PostFromLogger32(1, 0)
        PostFromLogger32(100, 0)
        PostFromLogger32(101, 0)
        ' Pumps the queue so that messages 1, 100 and 101 are handled before the checks that they
        ' changed neither the connection, the radio nor the caption.
        OnUi(Sub() Application.DoEvents())
        Assert.True(Connected)
        Assert.Equal("Using Radio 2", RadioInUse)
        Assert.Equal("LookupEQSL", OnUi(Function() Main.Label8.Text))
    End Sub

    <Fact>
    Public Sub TellsLogger32OnExit()
        ConnectProgram()
        StopProgram()
        ' Closing the form must send message 4 last; its value is not fixed.
        Assert.Matches("^Logger32 1: 4, \d+$", Logger32Received().Last())
    End Sub
End Class
