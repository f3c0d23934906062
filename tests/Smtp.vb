Imports System.Net.Sockets

' A one-message SMTP server on 127.0.0.1:2525, the port in the tests' web.config.
Public Module Smtp
    ' Runs the job with the server listening; returns what the client said to it.
    Function Mailed(job As Action(Of AbsoluteNewsManager)) As String
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 2525)
        listener.Start()
        Try
            ' The accept runs on another thread so the job can connect to it. Starting the
            ' listener first lets the job's connection wait in the queue.
            Dim said = Task.Run(Function() Converse(listener.AcceptTcpClient()))
            PageHost.Run(job)
            ' This blocks until the client sends QUIT or closes the connection.
            Return said.Result
        Finally
            ' This frees port 2525 for the next test, even if the job throws.
            listener.Stop()
        End Try
    End Function

    Function Converse(client As TcpClient) As String
        Dim said As New Text.StringBuilder()
        Using client
            Dim reader As New StreamReader(client.GetStream())
            Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            writer.WriteLine("220 ready")
            ' The data flag is true while inside a message body. ReadLine returns Nothing once the
            ' client closes.
            Dim line = reader.ReadLine(), data = False
            Do While line IsNot Nothing
                said.AppendLine(line)
                If data Then
                    ' A body ends at a line holding only "."; that line is recorded too.
                    data = line <> "."
                    If Not data Then writer.WriteLine("250 queued")
                ElseIf line.StartsWith("EHLO") Then
                    ' "250-" marks a continued reply line and "250 " ends it, so AUTH PLAIN is
                    ' advertised.
                    writer.WriteLine("250-ready" & vbCrLf & "250 AUTH PLAIN")
                ElseIf line = "DATA" Then
                    data = True
                    writer.WriteLine("354 go on")
                ElseIf line = "QUIT" Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Other commands, such as MAIL FROM or RCPT TO, get 250. AUTH gets 235 without
                    ' any checking.
                    writer.WriteLine(If(line.StartsWith("AUTH"), "235 ok", "250 ok"))
                End If
                line = reader.ReadLine()
            Loop
        End Using
        Return said.ToString()
    End Function
End Module
