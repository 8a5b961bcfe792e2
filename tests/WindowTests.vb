''' <summary>
''' Each test gets a GUID-named folder under the temp path, deleted with its contents in Dispose
''' after the form closes, and starts the program with no list file. Menu items are clicked through
''' ClickMenuItem, and their modal dialogs are answered by finding the file name box as the plain
''' drop-down ComboBox, the font size as the ListBox holding that size, and a colour as child 20 of
''' BaseColorControl. A lookup before any list file must change nothing and throw nothing. A mouse
''' down at 10,5 and a move to 40,25 must shift the window by 30,20. Settings changed before Exit
''' must return after RestartProgram saves and reloads them.
''' </summary>
Public Class WindowTests
    Implements IDisposable

    Private ReadOnly folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "lookupeqsl-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub New()
        StartProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
        IO.Directory.Delete(folder, True)
    End Sub

    Private Shared Sub TypeFileName(dialog As Form, path As String)
        dialog.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
    End Sub

    Private Shared Sub ChooseSize(dialog As Form, size As String)
        Dim sizes = dialog.Controls.OfType(Of ListBox).First(Function(l) l.Items.Contains(size))
        sizes.SelectedItem = size
    End Sub

    ' Clicks one of the dialog's base colours.
    Private Shared Sub ChooseBaseColor(dialog As Form)
        Dim baseColors = dialog.Controls.Cast(Of Control).First(Function(c) c.GetType().Name = "BaseColorControl")
        Raise(baseColors.Controls(20), "OnClick", EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub SelectedListFileIsShownRememberedAndKeptWhenTheChooserIsCancelled()
        Dim listFile = IO.Path.Combine(folder, "list.txt")
        IO.File.WriteAllText(listFile, "K1ABC,2024-01-02")
        Assert.True(WaitFor(Function() Logger32TextBoxhWnd <> IntPtr.Zero))
        LookUp("K1ABC")
        Assert.Equal({"LookupEQSL", "Select text file first"}, OnUi(Function() {Main.Label8.Text, Main.Label4.Text}))
        Assert.Null(Thrown)
        ClickMenuItem(Main.ToolStripMenuItem2)
        AnswerDialog("Open", Sub(d) TypeFileName(d, listFile), "Open")
        Assert.True(WaitFor(Function() Main.Label4.Text = "list.txt"))
        RestartProgram()
        Assert.Equal("list.txt", OnUi(Function() Main.Label4.Text))
        Assert.Equal(listFile, FileName)
        ClickMenuItem(Main.ToolStripMenuItem2)
        AnswerDialog("Open", Sub(d) Return, "Cancel")
        Assert.True(WaitFor(Function() OpenForm("Open") Is Nothing))
        Assert.Equal({"list.txt", listFile}, OnUi(Function() {Main.Label4.Text, FileName}))
    End Sub

    <Fact>
    Public Sub DownloadsTheMemberListFromEqsl()
        Dim saved = IO.Path.Combine(folder, "AGMemberListDated.txt")
        ClickMenuItem(Main.ToolStripMenuItem3)
        AnswerDialog("Save As", Sub(d) TypeFileName(d, saved), "Save")
        Assert.True(WaitFor(Function() IO.File.Exists(saved) AndAlso OpenForm("Save As") Is Nothing))
        Dim served = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/eqsl/www/qslcard/DownloadedFiles/AGMemberListDated.txt")
        Assert.Equal(IO.File.ReadAllText(served), IO.File.ReadAllText(saved))
    End Sub

    <Fact>
    Public Sub TitlebarFontDialogSetsTheTitleFont()
        ClickMenuItem(Main.ToolStripMenuItem8)
        AnswerDialog("Font", Sub(d) ChooseSize(d, "12"))
        Assert.True(WaitFor(Function() Main.Label8.Font.Size = 12))
    End Sub

    <Fact>
    Public Sub TextFontAndColoursRestyleTheDateAndResizeTheWindow()
        ClickMenuItem(Main.ToolStripMenuItem4)
        AnswerDialog("Font", Sub(d) ChooseSize(d, "20"))
        Assert.True(WaitFor(Function() Main.Label4.Font.Size = 20 AndAlso Main.Label5.Font.Size = 20))
        Assert.True(OnUi(Function() Main.Width >= Main.Label5.Width))
        ClickMenuItem(Main.ToolStripMenuItem5)
        AnswerDialog("Color", AddressOf ChooseBaseColor)
        Assert.True(WaitFor(Function() Main.Label4.ForeColor <> Color.Black))
        Assert.Equal(OnUi(Function() Main.ColorDialog1.Color), OnUi(Function() Main.Label5.ForeColor))
        ClickMenuItem(Main.ToolStripMenuItem6)
        AnswerDialog("Color", AddressOf ChooseBaseColor)
        Assert.True(WaitFor(Function() Main.BackColor <> Color.White))
        Assert.Equal({Main.ColorDialog2.Color, Main.ColorDialog2.Color}, OnUi(Function() {Main.Label4.BackColor, Main.Label5.BackColor}))
    End Sub

    <Fact>
    Public Sub DraggingTheTitleMovesTheWindow()
        Dim start = OnUi(Function() Main.Location)
        Raise(Main.Label8, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 5, 0))
        Raise(Main.Label8, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 40, 25, 0))
        Assert.Equal(New Point(start.X + 30, start.Y + 20), OnUi(Function() Main.Location))
    End Sub

    <Fact>
    Public Sub ExitSavesTheLookAndChoicesForTheNextStart()
        Dim listFile = IO.Path.Combine(folder, "list.txt")
        OnUi(Sub()
                 Main.Label5.Font = New Font("Arial", 14)
                 Main.Label5.ForeColor = Color.Navy
                 Main.Label5.BackColor = Color.Yellow
                 Main.Label8.Font = New Font("Arial", 11)
                 Main.ToolStripMenuItem1.Checked = True
                 Main.QSLMSGToolStripMenuItem.PerformClick()
                 Main.TextBox1.Text = listFile
                 Main.TextBox2.Text = "list.txt"
                 Main.Location = New Point(300, 200)
                 Main.ExitToolStripMenuItem1.PerformClick()
             End Sub)
        RestartProgram()
        Assert.Equal(14, OnUi(Function() Main.Label4.Font.Size))
        Assert.Equal(Color.Navy.ToArgb(), OnUi(Function() Main.Label4.ForeColor.ToArgb()))
        Assert.Equal(Color.Yellow.ToArgb(), OnUi(Function() Main.BackColor.ToArgb()))
        Assert.Equal(11, OnUi(Function() Main.Label8.Font.Size))
        Assert.True(OnUi(Function() Main.ToolStripMenuItem1.Checked AndAlso Main.QSLMSGToolStripMenuItem.Checked AndAlso Not Main.COMMENTToolStripMenuItem.Checked))
        Assert.Equal("list.txt", OnUi(Function() Main.Label4.Text))
        Assert.Equal(New Point(300, 200), OnUi(Function() Main.Location))
    End Sub
End Class
