' Runs a local SMTP relay that also sends an archive copy of each accepted mail. BccSendJob
' accepts a client on loopback, connects to the configured server and forwards commands and
' replies line by line while capturing each message in an Envelope. When the server answers the
' message's data with 250, DataComm4BCC replays it on that same server connection as a second
' transaction (RSET, MAIL, RCPT, DATA, text) addressed only to the archive mailbox. BccConnectInfo
' carries the server address, port, subject label and archive address shared by both classes. The
' copy's steps must run in this order, because each step accepts only replies that its state table
' maps to the previous phase or to its own.
Namespace rentanor
    Public Class BccConnectInfo
        Private myBccSMTPIp As String
        ''' <summary>
        ''' Kept as text; runSession converts it with CInt, so a non-numeric value throws there and
        ''' that session is logged as failed.
        ''' </summary>
        Private myBccSMTPPort As String
        Private myBccAccount As String
        Private myBccPswd As String
        ''' <summary>
        ''' An empty label leaves the copy's subject unchanged.
        ''' </summary>
        Private myBccLabel As String
        Private myBccMail As String


        'public　プロパティ
        Public Property BccSMTPIp() As String
            Get
                Return myBccSMTPIp
            End Get
            Set(ByVal Value As String)
                myBccSMTPIp = Value
            End Set
        End Property

        Public Property BccSMTPPort() As String
            Get
                Return myBccSMTPPort
            End Get
            Set(ByVal Value As String)
                myBccSMTPPort = Value
            End Set
        End Property

        Public Property BccAccount() As String
            Get
                Return myBccAccount
            End Get
            Set(ByVal Value As String)
                myBccAccount = Value
            End Set
        End Property

        Public Property BccPswd() As String
            Get
                Return myBccPswd
            End Get
            Set(ByVal Value As String)
                myBccPswd = Value
            End Set
        End Property

        Public Property BccLabel() As String
            Get
                Return myBccLabel
            End Get
            Set(ByVal Value As String)
                myBccLabel = Value
            End Set
        End Property

        Public Property BccMail() As String
            Get
                Return myBccMail
            End Get
            Set(ByVal Value As String)
                myBccMail = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Sends the archive copy as a new transaction over a server connection that the relay already
    ''' has open.
    ''' </summary>
    Public Class DataComm4BCC

        ''' <summary>
        ''' One state table instance serves every step and every copy made by this object.
        ''' </summary>
        Private myStatusMachine4Send As New StatusMachine4Send
        Private mySocket4MUA As SocketSR
        Private mySocket4MTA As SocketSR
        Private myBccConnectInfo As BccConnectInfo = Nothing
        Private myErrorMsg As ErrorMsg = Nothing

        Public Sub New(ByVal socket4MUA As SocketSR, ByVal socket4MTA As SocketSR, ByVal bccConnectInfo As BccConnectInfo)
            mySocket4MUA = socket4MUA
            mySocket4MTA = socket4MTA
            myBccConnectInfo = bccConnectInfo
        End Sub

        ''' <summary>
        ''' Until this is called, errorLog drops every message; relay calls it right after
        ''' constructing the object.
        ''' </summary>
        Public Sub setErrorMsgIns(ByVal errorMsg As ErrorMsg)
            myErrorMsg = errorMsg
        End Sub

        Private Sub errorLog(ByVal erMsg As String, ByVal erLvl As Integer)
            If myErrorMsg IsNot Nothing Then
                myErrorMsg.errLog("DataComm4BCC:" & erMsg, erLvl)
            End If
        End Sub

        ''' <summary>
        ''' Returns -1 at the first step that fails and sends nothing further, which leaves the
        ''' server mid-transaction; otherwise it returns prcDataSend's 0.
        ''' </summary>
        Public Function bccSend(ByVal env As Envelope) As Integer
            If prcReset() < 0 Then
                Return -1
            End If
            If prcMail(env) < 0 Then
                Return -1
            End If
            ' The only recipient is BccMail, so the copy never goes back to the original
            ' recipients.
            If prcRcpt(myBccConnectInfo.BccMail) < 0 Then
                Return -1
            End If
            If prcData() < 0 Then
                Return -1
            End If
            Return prcDataSend(env)
        End Function

        Private Function prcReset() As Integer
            mySocket4MTA.SendData("RSET" & vbCrLf)
            ' Replies that the state table maps to ph_Init keep the loop reading. ph_Reset ends it,
            ' and any other phase fails the step. Each later step follows this pattern with its
            ' own pair of phases.
            Do
                Dim receivedMsg As String = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                If nxtStatus = StatusMachine4Send.ph_Reset Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Init Then
                    Return -1
                End If
            Loop
            Return 0
        End Function
        Private Function prcMail(ByVal env As Envelope) As Integer
            ' relay stores the sender without its angle brackets, so they are added back here; a
            ' MAIL command that had no brackets yields an empty Sender and sends "MAIL From:<>".
            mySocket4MTA.SendData("MAIL From:<" & env.Sender & ">" & vbCrLf)
            Do
                Dim receivedMsg As String = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                If nxtStatus = StatusMachine4Send.ph_Mail Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Reset Then
                    Return -1
                End If
            Loop
            Return 0
        End Function
        Private Function prcRcpt(ByVal myBccRcpt As String) As Integer
            mySocket4MTA.SendData("RCPT To:<" & myBccRcpt & ">" & vbCrLf)
            Do
                Dim receivedMsg As String = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                If nxtStatus = StatusMachine4Send.ph_Rcpt Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Mail Then
                    Return -1
                End If
            Loop
            Return 0
        End Function
        Private Function prcData() As Integer
            mySocket4MTA.SendData("DATA" & vbCrLf)
            Do
                Dim receivedMsg As String = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                If nxtStatus = StatusMachine4Send.ph_Data Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Rcpt Then
                    Return -1
                End If
            Loop
            Return 0
        End Function
        ''' <summary>
        ''' Puts the label in front of the subject text as a base64 ISO-2022-JP encoded word. For
        ''' example, "Subject: Hi" becomes "Subject: =?ISO-2022-JP?B?&lt;label in base64&gt;?= Hi".
        ''' </summary>
        Private Function modBCCSubject(ByVal bccData As String) As String
            Dim myLabel As String = myBccConnectInfo.BccLabel
            Dim modData As String = bccData

            If (myLabel.Length > 0) Then
                Dim sendEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-2022-JP")
                Dim b64SubjHead As String = System.Convert.ToBase64String(sendEncode.GetBytes(myLabel))

                Dim subjLine As String = ""
                ' Any exception in this block goes to the empty Catch, so modData keeps the
                ' original text and the copy is sent without the label.
                Try
                    ' Only the exact case with one space after the colon matches; "subject:" or
                    ' "Subject:Hi" leaves the text unchanged, as does a subject with no CRLF after
                    ' it.
                    Dim subjIdx As Integer = bccData.IndexOf("Subject: ")
                    If subjIdx >= 0 Then
                        Dim crlfIdx As Integer = bccData.IndexOf(vbCrLf, subjIdx)
                        If (crlfIdx >= 0) Then
                            ' Mid is 1-based, so subjIdx+1 starts at the 0-based match, and the
                            ' length stops just before the CRLF; "Subject: Hi" followed by CRLF
                            ' gives the 11-character "Subject: Hi".
                            subjLine = Mid(bccData, subjIdx + 1, crlfIdx - subjIdx)
                            Dim rplmsg As String = Replace(subjLine, "Subject: ", "Subject: " & "=?ISO-2022-JP?B?" & b64SubjHead & "?= ")

                            ' Only the first copy of that line, the header line, is swapped; the
                            ' same text in the body stays.
                            modData = Replace(bccData, subjLine, rplmsg, 1, 1)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Else
                modData = bccData
            End If

            Return modData
        End Function
        Private Function prcDataSend(ByVal env As Envelope) As Integer

            ' No end-of-data line is added here, so the server replies only if the captured text
            ' already ends with the lone "." line that relay stores last.
            mySocket4MTA.SendData(modBCCSubject(env.Message.GetOriginalSrc))

            Do
                Dim receivedMsg As String = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                ' The finishing phase is ph_Init, the phase prcReset tolerates, which closes the
                ' cycle that the next bccSend starts.
                If nxtStatus = StatusMachine4Send.ph_Init Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Data Then
                    Return -1
                End If
            Loop
            Return 0
        End Function

    End Class

    ''' <summary>
    ''' Relays one mail client at a time on a local port to the SMTP server, and sends the archive
    ''' copy on the same connection once the server accepts a message.
    ''' </summary>
    Public Class BccSendJob
        Private myBccConnectInfo As BccConnectInfo
        Private myErrorMsg As ErrorMsg
        Private myListener As System.Net.Sockets.TcpListener

        Public Sub New(ByVal bccConnectInfo As BccConnectInfo, ByVal localPort As Integer, ByVal errorMsg As ErrorMsg)
            myBccConnectInfo = bccConnectInfo
            myErrorMsg = errorMsg
            ' Bound to loopback, so only programs on the same machine can connect.
            myListener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, localPort)
        End Sub

        Public Sub Start()
            ' The listener starts before the thread, so clients that connect early wait in its
            ' backlog; the background thread does not keep the process alive.
            myListener.Start()
            Dim th As New System.Threading.Thread(AddressOf acceptLoop)
            th.IsBackground = True
            th.Start()
        End Sub

        Public Sub [Stop]()
            ' This makes the blocked AcceptTcpClient throw, which ends acceptLoop; a session
            ' already running finishes first.
            myListener.Stop()
        End Sub

        Private Sub acceptLoop()
            Do
                Dim client As System.Net.Sockets.TcpClient
                Try
                    client = myListener.AcceptTcpClient()
                Catch ex As Exception
                    ' The listener was stopped.
                    Exit Sub
                End Try
                ' runSession runs on this thread, so the next client is accepted only after the
                ' current session ends.
                runSession(client)
            Loop
        End Sub

        Private Sub runSession(ByVal client As System.Net.Sockets.TcpClient)
            Dim server As System.Net.Sockets.TcpClient = Nothing
            Try
                myErrorMsg.errLog("BccSendJob:session from " & client.Client.RemoteEndPoint.ToString() & vbCrLf, ErrorMsg.er_INFO)
                server = New System.Net.Sockets.TcpClient(myBccConnectInfo.BccSMTPIp, CInt(myBccConnectInfo.BccSMTPPort))
                relay(New SocketSR(client.Client), New SocketSR(server.Client))
                myErrorMsg.errLog("BccSendJob:session ended" & vbCrLf, ErrorMsg.er_INFO)
            Catch ex As Exception
                myErrorMsg.errLog("BccSendJob:session failed: " & ex.Message & vbCrLf, ErrorMsg.er_INFO)
            End Try
            ' The log is written after every session, whether it ended normally or failed.
            myErrorMsg.writeLog("BCCsender.log")
            client.Close()
            If server IsNot Nothing Then
                server.Close()
            End If
        End Sub

        ''' <summary>
        ''' Passes every client line to the server and every reply back, keeps each mail in an
        ''' Envelope, and sends its copy before the server's 250 for the message reaches the client.
        ''' </summary>
        Private Sub relay(ByVal socket4MUA As SocketSR, ByVal socket4MTA As SocketSR)
            Dim dataComm As New DataComm4BCC(socket4MUA, socket4MTA, myBccConnectInfo)
            dataComm.setErrorMsgIns(myErrorMsg)
            ' This Envelope is used only if DATA comes before any MAIL FROM; each MAIL FROM
            ' replaces it.
            Dim env As New Envelope

            ' The server's greeting goes to the client before the first client line is read.
            socket4MUA.SendData(receiveReply(socket4MTA))
            Do
                Dim cmd As String = socket4MUA.ReceiveDATA()
                ' A Nothing line is taken as the client closing the connection.
                If cmd Is Nothing Then
                    Exit Sub
                End If
                socket4MTA.SendData(cmd)
                ' Each client line is read as drawing exactly one server reply, which keeps the
                ' two streams in step.
                Dim reply As String = receiveReply(socket4MTA)
                ' Upper-casing lets "mail from:" or "quit" match too, while cmd itself is
                ' forwarded unchanged.
                Dim verb As String = cmd.ToUpper()
                If verb.StartsWith("MAIL FROM:") Then
                    env = New Envelope
                    env.Sender = System.Text.RegularExpressions.Regex.Match(cmd, "<([^>]*)>").Groups(1).Value
                ElseIf verb.StartsWith("DATA") AndAlso reply.StartsWith("354") Then
                    socket4MUA.SendData(reply)
                    Dim line As String
                    Do
                        line = socket4MUA.ReceiveDATA()
                        If line Is Nothing Then
                            Exit Sub
                        End If
                        ' Every line is stored, including the final "." line that ends the loop.
                        env.Message.AddLine(line)
                        socket4MTA.SendData(line)
                    Loop Until line = "." & vbCrLf
                    reply = receiveReply(socket4MTA)
                    myErrorMsg.errLog("BccSendJob:mail from " & env.Sender & ": " & reply, ErrorMsg.er_INFO)
                    ' Only a 250 for the message triggers a copy; other codes reach the client
                    ' with no copy sent.
                    If reply.StartsWith("250") Then
                        If dataComm.bccSend(env) < 0 Then
                            myErrorMsg.errLog("BccSendJob:archive copy failed" & vbCrLf, ErrorMsg.er_INFO)
                            ' Ends the copy's open transaction, so the client's next MAIL is not
                            ' refused.
                            socket4MTA.SendData("RSET" & vbCrLf)
                            receiveReply(socket4MTA)
                        Else
                            myErrorMsg.errLog("BccSendJob:archive copy sent to " & myBccConnectInfo.BccMail & vbCrLf, ErrorMsg.er_INFO)
                        End If
                    End If
                End If
                ' For DATA this is the final reply to the message, because the 354 was already
                ' sent inside the branch.
                socket4MUA.SendData(reply)
                ' The server's reply to QUIT is forwarded first; runSession then closes both
                ' connections.
                If verb.StartsWith("QUIT") Then
                    Exit Sub
                End If
            Loop
        End Sub

        ''' <summary>
        ''' All lines of the server's next reply, up to the line without "-" after its code.
        ''' </summary>
        Private Function receiveReply(ByVal socket4MTA As SocketSR) As String
            Dim reply As String = ""
            Dim line As String
            Do
                line = socket4MTA.ReceiveDATA()
                If line Is Nothing Then
                    ' Throwing instead of returning sends control to runSession's Catch, which
                    ' logs the failure and closes both sockets.
                    Throw New System.IO.IOException("The SMTP server closed the connection.")
                End If
                ' "250-SIZE" continues the reply because its fourth character is "-", while "250
                ' OK" ends it.
                reply &= line
            Loop While Mid(line, 4, 1) = "-"
            Return reply
        End Function

    End Class


End Namespace
