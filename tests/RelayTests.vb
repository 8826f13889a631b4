Imports System.Net
Imports System.Net.Sockets

Public Class RelayTests
    Private Const Message As String = "From: alice@example.com" & vbCrLf & "To: bob@example.com" & vbCrLf &
        "Subject: Hello" & vbCrLf & vbCrLf & "Caf" & ChrW(&HE9) & " body" & vbCrLf & "> Subject: Hello" & vbCrLf & "." & vbCrLf

    ''' <summary>
    ''' Settings as BCCsender.ini holds them, then the send job as Form1 starts it, and mails
    ''' from one client session; gives the client's reply to the last message.
    ''' </summary>
    Private Function SendThroughBccSender(ByVal server As TestSmtpServer, ByVal label As String, Optional ByVal mails As Integer = 1) As String
        ' Binding to port 0 lets the system pick a free port, which is read and then released so
        ' the send job can listen on it; another process could take it in between.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim localPort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim ini As New rentanor.IniFile
        ' Writes the same file that Form1 reads, beside Form1's assembly. BccAccount and BccPswd
        ' are not written, so they keep what the file already holds or the empty default.
        Dim iniName As String = IO.Path.GetDirectoryName(GetType(Form1).Assembly.Location) & "\BCCsender.ini"
        ini.PutIni("BCCsender", "BccSMTPIp", "127.0.0.1", iniName)
        ini.PutIni("BCCsender", "BccSMTPPort", server.Port.ToString(), iniName)
        ini.PutIni("BCCsender", "BccLabel", label, iniName)
        ini.PutIni("BCCsender", "BccMail", "archive@example.com", iniName)
        ini.PutIni("BCCsender", "LocalPort", localPort.ToString(), iniName)
        ' The new Form1 is never shown, so its Load handler and licence check do not run; only the
        ' job is started.
        Call New Form1().startBccSendJob()

        Using client As New TcpClient("127.0.0.1", localPort)
            Dim mua As New rentanor.SocketSR(client.Client)
            Assert.StartsWith("220", mua.ReceiveDATA())
            mua.SendData("EHLO client" & vbCrLf)
            ' The EHLO reply is read one line at a time: a '250-' continuation line, then the
            ' final '250 ' line.
            Assert.StartsWith("250-", mua.ReceiveDATA())
            Assert.StartsWith("250 ", mua.ReceiveDATA())
            Dim reply As String = ""
            For n As Integer = 1 To mails
                mua.SendData("MAIL FROM:<alice@example.com> SIZE=100" & vbCrLf)
                Assert.StartsWith("250", mua.ReceiveDATA())
                mua.SendData("RCPT TO:<bob@example.com>" & vbCrLf)
                Assert.StartsWith("250", mua.ReceiveDATA())
                mua.SendData("DATA" & vbCrLf)
                Assert.StartsWith("354", mua.ReceiveDATA())
                mua.SendData(Message)
                ' This is the reply that follows the final '.' line, and only the last mail's
                ' reply is returned.
                reply = mua.ReceiveDATA()
            Next
            mua.SendData("QUIT" & vbCrLf)
            Assert.StartsWith("221", mua.ReceiveDATA())
            ' The job writes its log before it closes the session.
            Assert.Null(mua.ReceiveDATA())
            Return reply
        End Using
    End Function

    <Fact>
    Public Sub MailReachesServerAndLabelledCopyGoesToArchive()
        Dim server As New TestSmtpServer
        Assert.StartsWith("250", SendThroughBccSender(server, "テスト"))
        ' Two mails arrive: the client's own and the archive copy.
        Assert.Equal(2, server.Mails.Count)
        Assert.Equal({"<alice@example.com>", "<bob@example.com>", Message}, server.Mails(0))
        ' Only the first 'Subject: Hello' is changed (start 1, count 1), so the quoted '> Subject:
        ' Hello' line in the body stays as sent; the copy keeps the client's sender and goes to
        ' the BccMail address.
        Assert.Equal({"<alice@example.com>", "<archive@example.com>",
                      Replace(Message, "Subject: Hello", "Subject: =?ISO-2022-JP?B?GyRCJUYlOSVIGyhC?= Hello", 1, 1)}, server.Mails(1))
        ' The log is read by a relative path, from the current directory.
        Dim log As String = IO.File.ReadAllText("BCCsender.log")
        Assert.Contains("mail from alice@example.com: 250", log)
        Assert.Contains("archive copy sent to archive@example.com", log)
    End Sub

    <Fact>
    Public Sub RefusedArchiveCopyStillGivesClientItsReplyAndIsLogged()
        Dim server As New TestSmtpServer
        ' The archive address gets 550 at RCPT, so no copy reaches DATA.
        server.RefusedRcpt = "<archive@example.com>"
        ' The client's second mail in the session is not refused as a nested MAIL.
        Assert.StartsWith("250", SendThroughBccSender(server, "[BCC]", 2))
        ' Mails grows only when DATA ends, so these two entries are the client's two mails and the
        ' refused copies add none.
        Assert.Equal(2, server.Mails.Count)
        Assert.Contains("archive copy failed", IO.File.ReadAllText("BCCsender.log"))
    End Sub

    <Fact>
    Public Sub EmptyLabelLeavesCopyAsSent()
        Dim server As New TestSmtpServer
        SendThroughBccSender(server, "")
        ' With an empty label the copy's data is exactly the message.
        Assert.Equal(Message, server.Mails(1)(2))
    End Sub
End Class

''' <summary>
''' A small SMTP server on 127.0.0.1 for the relay tests: it keeps each mail it accepts as
''' sender, recipients and data, and refuses RefusedRcpt and a MAIL inside a transaction.
''' </summary>
Public Class TestSmtpServer
    ''' <summary>
    ''' Each entry is {sender, recipients joined by commas, data including its final '.' line}.
    ''' </summary>
    Public Mails As New List(Of String())
    Public RefusedRcpt As String = ""
    Public Port As Integer
    Private myListener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        myListener.Start()
        Port = CType(myListener.LocalEndpoint, IPEndPoint).Port
        ' Serve runs on a background thread while the test drives the relay; it accepts one
        ' connection only and ends after QUIT.
        Dim th As New Threading.Thread(AddressOf Serve)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Sub Serve()
        Using client As TcpClient = myListener.AcceptTcpClient()
            Dim mta As New rentanor.SocketSR(client.Client)
            Dim sender As String = "", rcpts As New List(Of String)
            mta.SendData("220 test" & vbCrLf)
            Do
                Dim cmd As String = mta.ReceiveDATA()
                ' Verbs are matched upper-cased, but addresses are taken from cmd as sent.
                Dim verb As String = cmd.ToUpper()
                Dim reply As String = "250 ok"
                If verb.StartsWith("EHLO") Then
                    ' The CRLF added after the If ends the second of these two lines.
                    reply = "250-test" & vbCrLf & "250 8BITMIME"
                ElseIf verb.StartsWith("MAIL FROM:") AndAlso sender <> "" Then
                    reply = "503 nested MAIL"
                ElseIf verb.StartsWith("MAIL FROM:") Then
                    sender = cmd.Substring(10).Split(" "c)(0).Trim()
                    rcpts.Clear()
                ElseIf verb.StartsWith("RCPT TO:") AndAlso cmd.Substring(8).Trim() = RefusedRcpt Then
                    reply = "550 refused"
                ElseIf verb.StartsWith("RCPT TO:") Then
                    ' Trim strips the line's CRLF before the address is kept.
                    rcpts.Add(cmd.Substring(8).Trim())
                ElseIf verb.StartsWith("DATA") Then
                    mta.SendData("354 go on" & vbCrLf)
                    ' Lines are gathered until one that is just '.', and that line is kept in
                    ' data.
                    Dim data As String = "", line As String
                    Do
                        line = mta.ReceiveDATA()
                        data &= line
                    Loop Until line = "." & vbCrLf
                    Mails.Add({sender, String.Join(",", rcpts), data})
                    ' Clearing sender ends the transaction, so the next MAIL FROM is accepted; the
                    ' common '250 ok' then follows.
                    sender = ""
                ElseIf verb.StartsWith("RSET") Then
                    ' RSET, which the archive copy's exchange starts with, also ends any open
                    ' transaction.
                    sender = ""
                ElseIf verb.StartsWith("QUIT") Then
                    mta.SendData("221 bye" & vbCrLf)
                    ' Exit Do skips the common reply, so 221 is the last line sent before the
                    ' connection closes.
                    Exit Do
                End If
                mta.SendData(reply & vbCrLf)
            Loop
        End Using
    End Sub
End Class
