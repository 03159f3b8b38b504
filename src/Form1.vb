' Receives text from phones over TCP port 8111 and over a Bluetooth serial-port service, shows it
' in TextBox1 and can append it to a log file on the desktop. StartListen runs at load and starts
' one background thread per listener. Each thread hands received text to the UI thread through
' Invoke with UpdateText or UpdateTextBT, then passes it to WriteToTrace. A TCP connection yields
' one message that is shown with a line break, while a Bluetooth connection stays open and its
' chunks are shown as they come with no break added. Closing the form stops the threads and closes
' the sockets and listener.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports InTheHand.Net
Imports InTheHand.Net.Bluetooth
Imports InTheHand.Net.Sockets

Public Class Form1

    Private serverSocket As Socket
    Private serverthread As Threading.Thread
    Private serverthreadBT As Threading.Thread
    ''' <summary>
    ''' Holds the current TCP connection so that FormClosed can close it while the TCP thread is
    ''' blocked on it.
    ''' </summary>
    Private clientSocket As Socket
    Private isWriteToFile As Boolean
    Private isBTAvailable As Boolean

    ''' <summary>
    ''' Holds the open Bluetooth stream, shared between the Bluetooth thread and FormClosed.
    ''' </summary>
    Private inSocketStream As Stream

    ' Serial Port Profile, the service that phones look for to open an RFCOMM stream.
    Private ServiceId As Guid = BluetoothService.SerialPort


    Private btListener As BluetoothListener


    ''' <summary>
    ''' The two listeners are started in separate Try blocks, so a missing Bluetooth radio still
    ''' leaves the TCP listener running, and a failed TCP bind still leaves Bluetooth running.
    ''' </summary>
    Private Sub StartListen()
        Try
            serverSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim serverEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 8111)
            serverSocket.Bind(serverEndPoint)
            ' Up to 50 pending connections can wait in the queue while the thread handles one at a
            ' time.
            serverSocket.Listen(50)
            serverthread = New Threading.Thread(AddressOf ServerThreadProc)
            serverthread.Start()
        Catch ex As Exception
            Console.WriteLine(ex.StackTrace)
            TextBox1.AppendText("Warning: Cannot start WiFi Listener." & vbCrLf & ex.Message & vbCrLf)
        End Try

        Try
            btListener = New BluetoothListener(ServiceId)
            btListener.Start()
            isBTAvailable = True
            serverthreadBT = New Threading.Thread(AddressOf ServerThreadProcBT)
            serverthreadBT.Start()
        Catch ex As Exception
            TextBox1.AppendText("Warning: Cannot start Bluetooth Listener." & vbCrLf & ex.Message & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Handles one connection per loop pass and makes only one Receive call, so only the bytes from
    ''' that first read are shown and traced.
    ''' </summary>
    Public Sub ServerThreadProc()
        Dim bufferSize As Integer = 4096
        Dim lenData As Integer
        Dim cmdByteBuffer As Byte()
        Dim cmdStr As String

        cmdByteBuffer = New Byte(bufferSize) {}

        TextBox1.Invoke(New UpdateTextCallback(AddressOf Me.UpdateText), New Object() {"Listening WiFi"})

        While (1 = 1)
            Try
                clientSocket = serverSocket.Accept()
                lenData = clientSocket.Receive(cmdByteBuffer)
                cmdStr = Encoding.UTF8.GetString(cmdByteBuffer, 0, lenData)

                TextBox1.Invoke(New UpdateTextCallback(AddressOf Me.UpdateText), New Object() {cmdStr})
                WriteToTrace(cmdStr)
                clientSocket.Close()
                clientSocket = Nothing
            Catch ex2 As Exception
                ' If Accept or Receive fails, the connection is closed and the loop goes back to
                ' accepting.
                If clientSocket IsNot Nothing Then clientSocket.Close()
            End Try
        End While

    End Sub


    ''' <summary>
    ''' Reads a single chunk from each Bluetooth client, shows it with a line break and closes the
    ''' connection.
    ''' </summary>
    Public Sub ServerThreadProcBT1()

        Dim bufferSize As Integer = 4096
        Dim lenData As Integer
        Dim cmdByteBuffer As Byte()
        Dim cmdStr As String

        cmdByteBuffer = New Byte(bufferSize) {}

        Dim blClient As BluetoothClient = Nothing
        Dim blStream As Stream = Nothing

        TextBox1.Invoke(New UpdateTextCallback(AddressOf Me.UpdateText), New Object() {"Listening BT"})

        While (1 = 1)
            Try
                blClient = btListener.AcceptBluetoothClient()
                blStream = blClient.GetStream()
                lenData = blStream.Read(cmdByteBuffer, 0, bufferSize)
                cmdStr = Encoding.UTF8.GetString(cmdByteBuffer, 0, lenData)

                TextBox1.Invoke(New UpdateTextCallback(AddressOf Me.UpdateText), New Object() {cmdStr})
                WriteToTrace(cmdStr)

                blStream.Close()
                blClient.Close()


            Catch ex2 As Exception
            End Try
        End While

    End Sub


    ''' <summary>
    ''' Unlike the TCP thread, this keeps reading from each Bluetooth client until it closes the
    ''' stream, so a long session arrives as many small chunks.
    ''' </summary>
    Public Sub ServerThreadProcBT()

        Dim bufferSize As Integer = 1024
        Dim lenData As Integer
        Dim cmdByteBuffer As Byte()
        Dim cmdStr As String

        cmdByteBuffer = New Byte(bufferSize) {}
        Dim cmdCharBuffer As Char() = New Char(Encoding.UTF8.GetMaxCharCount(bufferSize)) {}

        Dim blClient As BluetoothClient = Nothing


        While (1 = 1)
            Try
                ' Runs at the start of every pass, so "Listening BT" appears again after each
                ' client disconnects.
                TextBox1.Invoke(New UpdateTextCallback(AddressOf Me.UpdateText), New Object() {"Listening BT"})
                blClient = btListener.AcceptBluetoothClient()
                inSocketStream = blClient.GetStream
                ' One decoder per connection keeps a character that is split across two reads whole.
                Dim btDecoder As Decoder = Encoding.UTF8.GetDecoder()
                Try
                    While (1 = 1)
                        lenData = inSocketStream.Read(cmdByteBuffer, 0, bufferSize)
                        ' Passing lenData = 0 as the flush flag makes the decoder emit any bytes
                        ' it is still holding once the stream ends.
                        cmdStr = New String(cmdCharBuffer, 0, btDecoder.GetChars(cmdByteBuffer, 0, lenData, cmdCharBuffer, 0, lenData = 0))
                        TextBox1.Invoke(New UpdateTextCallbackBT(AddressOf Me.UpdateTextBT), New Object() {cmdStr})
                        WriteToTrace(cmdStr, False)
                        ' A zero-length read means the peer has closed the stream. What it flushes,
                        ' usually an empty string, still goes to the display and the trace before the loop ends.
                        If lenData = 0 Then Exit While
                    End While
                Catch ex As Exception

                End Try
                ' Runs both after a clean end of stream and after a read error, because the inner
                ' Catch swallows the error.
                inSocketStream.Close()
                blClient.Close()
            Catch ex2 As Exception

            End Try
        End While

    End Sub
    Public Delegate Sub UpdateTextCallbackBT(ByVal [txt] As String)

    Private Sub UpdateTextBT(ByVal [txt] As String)
        Try
            TextBox1.AppendText([txt])

            ' When the text passes 30000 characters, the first 10000 are dropped. For example,
            ' 30001 characters are cut down to 20001.
            If TextBox1.Text.Length > 30000 Then
                Me.TextBox1.Text = Me.TextBox1.Text.Substring(10000)
            End If
        Catch ex As Exception
            MsgBox("UpdateTextBT Error:" & ex.Message)
        End Try
    End Sub


    Public Delegate Sub UpdateTextCallback(ByVal [txt] As String)

    ''' <summary>
    ''' Works like UpdateTextBT but adds a CRLF, because each TCP message is complete.
    ''' </summary>
    Private Sub UpdateText(ByVal [txt] As String)
        Try
            TextBox1.AppendText([txt] & vbCrLf)

            If TextBox1.Text.Length > 30000 Then
                Me.TextBox1.Text = Me.TextBox1.Text.Substring(10000)
            End If
        Catch ex As Exception
            MsgBox("UpdateText Error:" & ex.Message)
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.TextBox1.Text = ""
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        StartListen()
    End Sub

    ''' <summary>
    ''' Each shutdown step has its own Try, so a field left Nothing by a listener that failed to
    ''' start does not stop the remaining steps.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            Try
                serverthread.Abort()
            Catch ex As Exception
            End Try
            Try
                serverSocket.Close()
            Catch ex As Exception
            End Try
            Try
                clientSocket.Close()
            Catch ex As Exception
            End Try

            Try
                serverthreadBT.Abort()
            Catch ex As Exception
            End Try

            Try
                btListener.Stop()
            Catch ex As Exception
            End Try
            Try
                inSocketStream.Close()
            Catch ex As Exception
            End Try


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens, writes and closes the file on every call, so each message is on disk at once. It does
    ''' nothing while tracing is turned off.
    ''' </summary>
    Private Sub WriteToTrace(ByVal txt As String, Optional ByVal writeNewLine As Boolean = True)

        If Not (isWriteToFile) Then Exit Sub

        Try
            Dim sw As StreamWriter
            ' True opens the file in append mode, so traces build up across runs.
            sw = New StreamWriter(System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\vco_trace_mobile.log", True, System.Text.Encoding.UTF8)
            If writeNewLine Then
                sw.Write([txt] & vbCrLf)
            Else
                sw.Write(txt)
            End If

            sw.Close()
            sw = Nothing
        Catch ex As Exception
            MsgBox("WriteToTrace Error:" & ex.Message)
        End Try
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Tracing starts on before any listener runs, and stays on until the checkbox is changed.
        isWriteToFile = True
        StartListen()
    End Sub

    ''' <summary>
    ''' The background threads read this flag on their next message, so a change affects text
    ''' received after it.
    ''' </summary>
    Private Sub chkTrace_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTrace.CheckedChanged
        isWriteToFile = chkTrace.Checked
    End Sub
End Class
