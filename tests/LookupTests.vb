''' <summary>
''' Checks how a callsign looked up in the Logger32 window is found in the members list written by
''' ConnectProgram, shown on the main form, and optionally written back into Logger32's text box.
''' The constructor connects and empties ownTextBox before each test, so every check of that box
''' sees only what the test itself caused. Dispose closes the form.
''' </summary>
Public Class LookupTests
    Implements IDisposable

    Public Sub New()
        ConnectProgram()
        OnUi(Sub() Logger32Control("ownTextBox").Text = "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub

    Private ReadOnly Property Logger32Text As String
        Get
            Return OnUi(Function() Logger32Control("ownTextBox").Text)
        End Get
    End Property

    <Fact>
    Public Sub TakesTheCallWithOneOrTwoLengthDigitsAndResetsOnEndOfRecord()
        LookUp("K1ABC")
        ' Five characters take a one-digit ADIF length; VE3ABCDEFG has ten, so its tag needs two
        ' digits.
        Assert.True(WaitFor(Function() Main.RichTextBox1.Text = "<CALL:5>K1ABC"))
        Assert.Equal("K1ABC", strCall)
        LookUp("VE3ABCDEFG")
        Assert.True(WaitFor(Function() Main.Label8.Text = "VE3ABCDEFG"))
        Assert.Equal("2021-03-04", OnUi(Function() Main.Label4.Text))
        ' End of record puts the caption back to the program name and the date label back to the
        ' list's file title.
        OnUi(Sub() CType(Logger32Control("End QSO"), Button).PerformClick())
        Assert.Equal("LookupEQSL", OnUi(Function() Main.Label8.Text))
        Assert.Equal("members.txt", OnUi(Function() Main.Label4.Text))
    End Sub

    <Fact>
    Public Sub LooksUpListedAndUnlistedCalls()
        LookUp("K1ABC")
        Assert.True(WaitFor(Function() Main.Label8.Text = "K1ABC"))
        Assert.Equal("2024-01-02", OnUi(Function() Main.Label4.Text))
        ' With auto-transfer left off, a found date is shown but nothing reaches Logger32.
        Assert.Equal("", Logger32Text)
        LookUp("N0CALL")
        Assert.True(WaitFor(Function() Main.Label8.Text = "N0CALL"))
        Assert.Equal("not eQSL user", OnUi(Function() Main.Label4.Text))
    End Sub

    <Fact>
    Public Sub AutoTransferWritesTheChosenFieldButNeverTheZeroDate()
        OnUi(Sub()
                 Main.ToolStripMenuItem1.PerformClick()
                 Main.USER2ToolStripMenuItem.PerformClick()
                 ' Clicking USER2 twice still leaves it checked, so a click selects a field rather
                 ' than toggling it, and only one field stays checked.
                 Main.USER2ToolStripMenuItem.PerformClick()
             End Sub)
        Assert.Equal({False, False, False, True, False}, OnUi(Function() {Main.COMMENTToolStripMenuItem.Checked, Main.QSLMSGToolStripMenuItem.Checked, Main.USER1ToolStripMenuItem.Checked, Main.USER2ToolStripMenuItem.Checked, Main.USER3ToolStripMenuItem.Checked}))
        LookUp("K1ABC")
        ' 15 is the length of "eQSL 2024-01-02": 4 + 1 + 10.
        Assert.True(WaitFor(Function() Logger32Text = "<USER_2:15>eQSL 2024-01-02"))
        LookUp("W1AW")
        Assert.True(WaitFor(Function() Main.Label8.Text = "W1AW"))
        Assert.Equal("0000-00-00", OnUi(Function() Main.Label4.Text))
        ' W1AW's all-zero date is shown but not transferred, so the previous value stays.
        Assert.Equal("<USER_2:15>eQSL 2024-01-02", Logger32Text)
    End Sub

    <Fact>
    Public Sub ClickOnTheDateSendsOnlyAFoundRealDate()
        LookUp("W1AW")
        Assert.True(WaitFor(Function() Main.Label8.Text = "W1AW"))
        Raise(Main.Label4, "OnClick", EventArgs.Empty)
        Assert.Equal("", Logger32Text)
        LookUp("K1ABC")
        Assert.True(WaitFor(Function() Main.Label8.Text = "K1ABC"))
        Raise(Main.Label4, "OnClick", EventArgs.Empty)
        ' With no field chosen, a click on the date writes to COMMENT.
        Assert.Equal("<COMMENT:15>eQSL 2024-01-02", Logger32Text)
    End Sub
End Class
