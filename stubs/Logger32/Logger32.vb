' Stand-in for Logger32, the Windows logging program that LookupEQSL talks to; the real one can't
' be had here. The user32 stand-in (stubs/user32) loads this assembly into LookupEQSL's own process
' and calls Start, which opens a form titled "Logger32" and registers the handler that carries out
' the four user32 calls. As Logger32 it answers the registered message (1 connect, 2 client's text
' box, 3 own text box, 4 client gone), lists every message it receives and writes it to standard
' output, and offers what a Logger32 user does: look up a callsign, end the QSO, post a message.
' LOGGER32_BUSY (default 0) refuses the first that many of "Logger32 1", "Logger32 2", ...;
' LOGGER32_DELAY (seconds, default 0) opens the window that much later.
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace Logger32

    Public Class Logger32
        Inherits Form

        Private Delegate Function User32Handler(ByVal callKind As Integer, ByVal hWnd As IntPtr, ByVal msg As IntPtr, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal text As IntPtr) As IntPtr

        <DllImport("user32")>
        Private Shared Sub L32_SetHandler(ByVal handler As User32Handler)
        End Sub

        Private Shared ReadOnly handlerKeeper As User32Handler = AddressOf HandleCall
        Private Shared ReadOnly messageNumbers As New Dictionary(Of String, Integer)

        Private ReadOnly received As New ListBox With {.Dock = DockStyle.Fill, .Name = "received"}
        Private ReadOnly ownTextBox As New TextBox With {.Dock = DockStyle.Top, .Name = "ownTextBox"}
        Private ReadOnly callsign As New TextBox With {.Width = 90, .Name = "callsign"}
        Private ReadOnly messageNumber As New TextBox With {.Width = 40, .Name = "messageNumber"}
        Private ReadOnly messageValue As New TextBox With {.Width = 40, .Name = "messageValue"}
        Private clientWindow As IntPtr
        Private clientTextBox As IntPtr
        Private clientMessage As Integer

        Public Shared Sub Start()
            L32_SetHandler(handlerKeeper)
            Dim delay As Integer = Val(Environment.GetEnvironmentVariable("LOGGER32_DELAY"))
            If delay <= 0 Then
                Call New Logger32().Show()
            Else
                Dim opener As New Timer With {.Interval = delay * 1000}
                AddHandler opener.Tick, Sub()
                                            opener.Dispose()
                                            Call New Logger32().Show()
                                        End Sub
                opener.Start()
            End If
        End Sub

        Public Sub New()
            Text = "Logger32"
            Size = New Size(360, 300)
            StartPosition = FormStartPosition.Manual
            Location = New Point(220, 0)
            Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 64}
            row.Controls.Add(callsign)
            row.Controls.Add(NewButton("Look up", Sub() WriteToClient("<CALL:" & Len(callsign.Text) & ">" & callsign.Text, True)))
            row.Controls.Add(NewButton("End QSO", Sub() WriteToClient("<EOR>", False)))
            row.Controls.Add(New Label With {.Text = "Message", .AutoSize = True})
            row.Controls.Add(messageNumber)
            row.Controls.Add(messageValue)
            row.Controls.Add(NewButton("Post", Sub() Post(clientWindow, clientMessage, Val(messageNumber.Text), Val(messageValue.Text))))
            Controls.Add(received)
            Controls.Add(ownTextBox)
            Controls.Add(row)
        End Sub

        Private Shared Function NewButton(ByVal caption As String, ByVal onClick As Action) As Button
            Dim b As New Button With {.Text = caption, .Name = caption, .AutoSize = True}
            AddHandler b.Click, Sub() onClick()
            Return b
        End Function

        Private Sub WriteToClient(ByVal adif As String, ByVal lookUp As Boolean)
            If clientTextBox = IntPtr.Zero Then Exit Sub
            Deliver(clientTextBox, 12, 0, adif)
            If lookUp Then Post(clientWindow, clientMessage, 109, 0)
        End Sub

        ' The four user32 calls, as handed on by the user32 stand-in.
        Private Shared Function HandleCall(ByVal callKind As Integer, ByVal hWnd As IntPtr, ByVal msg As IntPtr, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal text As IntPtr) As IntPtr
            Select Case callKind
                Case 0 ' FindWindow
                    Dim title As String = Marshal.PtrToStringAnsi(text)
                    ' Only this process's open forms are searched, and only by title, whereas the
                    ' real FindWindow looks through the top-level windows of every process and can
                    ' also match a window class.
                    For Each f As Form In Application.OpenForms
                        If f.Text = title Then Return f.Handle
                    Next
                    Return IntPtr.Zero
                Case 1 ' RegisterWindowMessage
                    Dim name As String = Marshal.PtrToStringAnsi(text)
                    SyncLock messageNumbers
                        ' Numbers count up from &HC000 in the order names are first seen in this
                        ' process, whereas the real RegisterWindowMessage gives each name one
                        ' number in the range &HC000 to &HFFFF that is the same for every process.
                        If Not messageNumbers.ContainsKey(name) Then messageNumbers(name) = &HC000 + messageNumbers.Count
                        Return New IntPtr(messageNumbers(name))
                    End SyncLock
                Case 2 ' PostMessage
                    Return New IntPtr(CInt(Post(hWnd, msg.ToInt32(), wParam.ToInt64(), lParam.ToInt64())))
                Case Else ' SendMessage
                    Return New IntPtr(CInt(Deliver(hWnd, msg.ToInt32(), wParam.ToInt64(), Marshal.PtrToStringAnsi(text), lParam.ToInt64())))
            End Select
        End Function

        Private Shared Function Post(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Long, ByVal lParam As Long) As Boolean
            Dim target As Control = Control.FromHandle(hWnd)
            If target Is Nothing Then Return False
            target.BeginInvoke(Sub() CallWndProc(target, msg, wParam, lParam))
            Return True
        End Function

        Private Shared Function Deliver(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Long, ByVal text As String, Optional ByVal lParam As Long = 0) As Boolean
            Dim target As Control = Control.FromHandle(hWnd)
            If target Is Nothing Then Return False
            If msg = 12 Then ' WM_SETTEXT
                target.Invoke(Sub() target.Text = text)
            Else
                target.Invoke(Sub() CallWndProc(target, msg, wParam, lParam))
            End If
            Return True
        End Function

        Private Shared Sub CallWndProc(ByVal target As Control, ByVal msg As Integer, ByVal wParam As Long, ByVal lParam As Long)
            Dim m As Message = Message.Create(target.Handle, msg, New IntPtr(wParam), New IntPtr(lParam))
            Dim wndProc As MethodInfo = target.GetType().GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(Message).MakeByRefType()}, Nothing)
            ' As in a message loop, what the window procedure throws goes to Application.ThreadException.
            Try
                wndProc.Invoke(target, New Object() {m})
            Catch ex As TargetInvocationException
                Application.OnThreadException(ex.InnerException)
            End Try
        End Sub

        ' Logger32's side of the registered message.
        Protected Overrides Sub WndProc(ByRef m As Message)
            Dim name As String = Nothing
            SyncLock messageNumbers
                For Each entry As KeyValuePair(Of String, Integer) In messageNumbers
                    If entry.Value = m.Msg Then name = entry.Key
                Next
            End SyncLock
            If name IsNot Nothing Then
                Dim line As String = name & ": " & m.WParam.ToInt64() & ", " & m.LParam.ToInt64()
                received.Items.Add(line)
                Console.WriteLine("Logger32 received " & line)
                Select Case m.WParam.ToInt64()
                    Case 1 ' connect
                        Dim busy As Integer = Val(Environment.GetEnvironmentVariable("LOGGER32_BUSY"))
                        Dim refused As Boolean = False
                        For n As Integer = 1 To busy
                            If name = "Logger32 " & n Then refused = True
                        Next
                        clientWindow = m.LParam
                        clientMessage = m.Msg
                        Post(clientWindow, m.Msg, 0, If(refused, 0, 1))
                    Case 2
                        clientTextBox = m.LParam
                    Case 3
                        Post(clientWindow, m.Msg, 3, ownTextBox.Handle.ToInt64())
                    Case 4
                        clientWindow = IntPtr.Zero
                        clientTextBox = IntPtr.Zero
                End Select
            End If
            MyBase.WndProc(m)
        End Sub
    End Class
End Namespace
