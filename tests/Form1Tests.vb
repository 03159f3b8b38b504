Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports Xunit

' All tests share port 8111, so they stay in this one class and run one after another.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The form is expected to append each received message to this file; the tests compare its
    ''' whole text before and after sending, so any other writer to it during a run would break
    ''' those equality checks.
    ''' </summary>
    Private ReadOnly tracePath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\vco_trace_mobile.log"
    Private form As LogServer.Form1

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh form whose
    ''' listener is already up once OpenForm returns.
    ''' </summary>
    Public Sub New()
        OpenForm()
    End Sub

    ''' <summary>
    ''' Closing the form is what frees port 8111 for the form that the next test opens.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    Private Sub OpenForm()
        form = New LogServer.Form1()
        form.Show()
        WaitFor(Function() WindowText().Contains("Listening WiFi"))
    End Sub

    Private Function ControlNamed(name As String) As Control
        Return form.Controls(name)
    End Function

    Private Function WindowText() As String
        Return ControlNamed("TextBox1").Text
    End Function

    Private Function ReadTrace() As String
        Return If(File.Exists(tracePath), File.ReadAllText(tracePath), "")
    End Function

    ' Pumps the form's messages, so that the listener's Invoke can run, until the condition holds.
    Private Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = DateTime.Now.AddSeconds(10)
        ' Polls every 10 ms for up to 10 seconds; the condition is checked once more afterwards so
        ' that a timeout fails with the window's contents in the message.
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.True(condition(), "Timed out; the window shows: " & WindowText())
    End Sub

    Private Sub Send(message As String)
        ' Each message travels on its own connection, which Using closes before the wait starts.
        Using client As New TcpClient("127.0.0.1", 8111)
            Dim data = Encoding.UTF8.GetBytes(message)
            client.GetStream().Write(data, 0, data.Length)
        End Using
        ' Matching the end of the text confirms the form appended the message followed by CRLF.
        WaitFor(Function() WindowText().EndsWith(message & vbCrLf))
    End Sub

    <Fact>
    Public Sub StartShowsListeningAndBluetoothWarningAndReceivesTcp()
        Assert.Contains("Listening WiFi" & vbCrLf, WindowText())
        Assert.Contains("Warning: Cannot start Bluetooth Listener.", WindowText())
        Send("started")
    End Sub

    <Fact>
    Public Sub TcpMessagesAreShownOnLinesAndAppendedToTrace()
        Dim before = ReadTrace()
        Send("first line")
        ' Non-ASCII characters check that the UTF-8 bytes are decoded intact in both the window
        ' and the trace.
        Send("zweite Zeile: größer → 終")
        Assert.EndsWith(vbCrLf & "first line" & vbCrLf & "zweite Zeile: größer → 終" & vbCrLf, WindowText())
        Assert.Equal(before & "first line" & vbCrLf & "zweite Zeile: größer → 終" & vbCrLf, ReadTrace())
    End Sub

    <Fact>
    Public Sub TraceCheckboxStopsAndResumesWriting()
        Dim trace = CType(ControlNamed("chkTrace"), CheckBox)
        Dim before = ReadTrace()
        trace.Checked = False
        Send("not written")
        Assert.Equal(before, ReadTrace())
        trace.Checked = True
        Send("written again")
        Assert.Equal(before & "written again" & vbCrLf, ReadTrace())
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheWindow()
        Send("to be cleared")
        CType(ControlNamed("Button2"), Button).PerformClick()
        Assert.Equal("", WindowText())
    End Sub

    <Fact>
    Public Sub TextPast30000CharactersDropsTheOldest10000()
        ' 29991 filler characters, plus 8 for "overflow" and 2 for CRLF, make 30001, one past
        ' 30000, so the expected text is everything after the first 10000 characters.
        Dim filler = New String("x"c, 29991)
        ControlNamed("TextBox1").Text = filler
        Send("overflow")
        Assert.Equal((filler & "overflow" & vbCrLf).Substring(10000), WindowText())
    End Sub

    <Fact>
    Public Sub ClosingStopsTheListenerAndANewFormListensAgain()
        form.Close()
        ' With the form closed, nothing listens on 8111, so the connection must be refused.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 8111))
        OpenForm()
        Send("after reopen")
    End Sub
End Class
