' Stand-in for the shop's mail server: a small SMTP receiver on 127.0.0.1 that keeps each message it gets.
' It speaks just enough SMTP for System.Net.Mail.SmtpClient (no STARTTLS, no AUTH).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Stubs

    ''' <summary>One message as received: envelope sender, recipients and the raw DATA text (dot-unstuffed, without the final "." line).</summary>
    Public Class SmtpMessage
        Public From As String
        Public Recipients As New List(Of String)
        Public Data As String
    End Class

    ''' <summary>Listens on 127.0.0.1 at the given port from New until Stop/Dispose.</summary>
    Public Class SmtpReceiver
        Implements IDisposable

        Private ReadOnly _listener As TcpListener
        Private ReadOnly _messages As New List(Of SmtpMessage)
        Private ReadOnly _lock As New Object()

        Public Sub New(port As Integer)
            _listener = New TcpListener(IPAddress.Loopback, port)
            _listener.Start()
            Dim t As New Thread(AddressOf AcceptLoop)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>A copy of the messages received so far.</summary>
        Public ReadOnly Property Messages As List(Of SmtpMessage)
            Get
                SyncLock _lock
                    Return New List(Of SmtpMessage)(_messages)
                End SyncLock
            End Get
        End Property

        ''' <summary>Waits until at least count messages have arrived; False on timeout.</summary>
        Public Function WaitFor(count As Integer, timeoutMs As Integer) As Boolean
            Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(timeoutMs)
            SyncLock _lock
                While _messages.Count < count
                    Dim left As Integer = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
                    If left <= 0 Then Return False
                    Monitor.Wait(_lock, left)
                End While
                Return True
            End SyncLock
        End Function

        Public Sub [Stop]()
            _listener.Stop()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

        Private Sub AcceptLoop()
            Do
                Dim client As TcpClient
                Try
                    client = _listener.AcceptTcpClient()
                Catch ex As SocketException
                    Return
                Catch ex As ObjectDisposedException
                    Return
                Catch ex As InvalidOperationException
                    Return
                End Try
                Dim t As New Thread(Sub() Serve(client))
                t.IsBackground = True
                t.Start()
            Loop
        End Sub

        Private Sub Serve(client As TcpClient)
            Try
                Using client
                    Dim stream As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream, New UTF8Encoding(False))
                    Dim writer As New StreamWriter(stream, New UTF8Encoding(False))
                    writer.NewLine = vbCrLf
                    writer.AutoFlush = True
                    writer.WriteLine("220 localhost SMTP stand-in ready")
                    Dim current As New SmtpMessage()
                    Do
                        ' StreamReader.ReadLine also ends a line at a lone CR or a lone LF, while
                        ' SMTP ends command and data lines only at CRLF, so text holding a bare CR
                        ' or LF is split into separate lines here.
                        Dim line As String = reader.ReadLine()
                        If line Is Nothing Then Return
                        Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                        Select Case verb
                            Case "EHLO"
                                writer.WriteLine("250-localhost")
                                writer.WriteLine("250 8BITMIME")
                            Case "HELO", "NOOP"
                                writer.WriteLine("250 OK")
                            Case "MAIL"
                                current = New SmtpMessage()
                                current.From = ParseAddress(line)
                                writer.WriteLine("250 OK")
                            Case "RCPT"
                                current.Recipients.Add(ParseAddress(line))
                                writer.WriteLine("250 OK")
                            Case "RSET"
                                current = New SmtpMessage()
                                writer.WriteLine("250 OK")
                            Case "DATA"
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim data As New StringBuilder()
                                Do
                                    Dim dataLine As String = reader.ReadLine()
                                    If dataLine Is Nothing Then Return
                                    If dataLine = "." Then Exit Do
                                    If dataLine.StartsWith(".") Then dataLine = dataLine.Substring(1)
                                    data.Append(dataLine).Append(vbCrLf)
                                Loop
                                current.Data = data.ToString()
                                SyncLock _lock
                                    _messages.Add(current)
                                    Monitor.PulseAll(_lock)
                                End SyncLock
                                current = New SmtpMessage()
                                writer.WriteLine("250 OK")
                            Case "QUIT"
                                writer.WriteLine("221 Bye")
                                Return
                            Case Else
                                writer.WriteLine("502 Command not implemented")
                        End Select
                    Loop
                End Using
            Catch ex As IOException
                ' the client closed the connection
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        ' The address between < and > (or the text after the colon when there are no brackets).
        Private Shared Function ParseAddress(line As String) As String
            Dim open As Integer = line.IndexOf("<"c)
            Dim close As Integer = line.IndexOf(">"c, Math.Max(open, 0))
            If open >= 0 AndAlso close > open Then Return line.Substring(open + 1, close - open - 1)
            Return line.Substring(line.IndexOf(":"c) + 1).Trim()
        End Function

    End Class

End Namespace
