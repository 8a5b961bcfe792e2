''' <summary>
''' Checks the program's first moments. With no list file it must show the title and the prompt,
''' with Label4 as wide as the window, and after connecting it must hold the handle of a text box on
''' the Logger32 form. With LOGGER32 unset at start it must show "Logger32 not found", then connect
''' within eight seconds once the variable is restored. Dispose closes the form after each test.
''' </summary>
Public Class StartTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub

    <Fact>
    Public Sub StartShowsTitleAndAsksForListFile()
        StartProgram()
        Assert.Equal("LookupEQSL", OnUi(Function() Main.Label8.Text))
        Assert.Equal("Select text file first", OnUi(Function() Main.Label4.Text))
        Assert.Equal(OnUi(Function() Main.Label4.Width), OnUi(Function() Main.Width))
    End Sub

    <Fact>
    Public Sub ConnectsToLogger32()
        StartProgram()
        Assert.True(WaitFor(Function() Main.Label8.BackColor = Color.LightGreen))
        Assert.True(WaitFor(Function() Logger32TextBoxhWnd <> IntPtr.Zero))
        Assert.Equal("Logger32", OnUi(Function() Control.FromHandle(Logger32TextBoxhWnd).FindForm().Text))
    End Sub

    <Fact>
    Public Sub FindsLogger32OnceItIsThere()
        Dim logger32 = Environment.GetEnvironmentVariable("LOGGER32")
        Environment.SetEnvironmentVariable("LOGGER32", Nothing)
        Try
            StartProgram()
            Assert.Equal("Logger32 not found", OnUi(Function() Main.Label6.Text))
        Finally
            Environment.SetEnvironmentVariable("LOGGER32", logger32)
        End Try
        Assert.True(WaitFor(Function() Main.Label8.BackColor = Color.LightGreen, 8))
    End Sub
End Class
