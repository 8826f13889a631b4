Namespace rentanor
    ''' <summary>
    ''' Holds the archive server and copy settings. The port is kept as a string.
    ''' </summary>
    Public Class BccConnectInfo
        Private myBccSMTPIp As String
        Private myBccSMTPPort As String
        Private myBccAccount As String
        Private myBccPswd As String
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
    ''' Runs the SMTP exchange on mySocket4MTA for the archive copy. mySocket4MUA is only stored
    ''' here.
    ''' </summary>
    Public Class DataComm4BCC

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

        Public Sub setErrorMsgIns(ByVal errorMsg As ErrorMsg)
            myErrorMsg = errorMsg
        End Sub

        ''' <summary>
        ''' Logging is skipped until setErrorMsgIns supplies an ErrorMsg.
        ''' </summary>
        Private Sub errorLog(ByVal erMsg As String, ByVal erLvl As Integer)
            If myErrorMsg IsNot Nothing Then
                myErrorMsg.errLog("DataComm4BCC:" & erMsg, erLvl)
            End If
        End Sub

        ''' <summary>
        ''' Sends one archive copy in strict SMTP order: RSET, MAIL, RCPT, DATA, then the message.
        ''' The first step that fails returns -1, and no later command is sent.
        ''' </summary>
        Public Function bccSend(ByVal env As Envelope) As Integer
            If prcReset() < 0 Then
                Return -1
            End If
            If prcMail(env) < 0 Then
                Return -1
            End If
            ' Only the archive address is given as recipient, so the copy never goes to the
            ' envelope's own recipients.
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
            ' Replies that the state table maps to ph_Init keep the loop reading. ph_Rest ends it,
            ' and any other phase fails the step. Each later step follows this pattern with its
            ' own pair of phases.
            Do
                Dim receivedMsg As Object = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                If nxtStatus = StatusMachine4Send.ph_Rest Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Init Then
                    Return -1
                End If
            Loop
            Return 0
        End Function
        Private Function prcMail(ByVal env As Envelope) As Integer
            mySocket4MTA.SendData("MAIL From:<" & env.Sender & ">" & vbCrLf)
            Do
                Dim receivedMsg As Object = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                If nxtStatus = StatusMachine4Send.ph_Mail Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Rest Then
                    Return -1
                End If
            Loop
            Return 0
        End Function
        Private Function prcRcpt(ByVal myBccRcpt As String) As Integer
            mySocket4MTA.SendData("RCPT To:<" & myBccRcpt & ">" & vbCrLf)
            Do
                Dim receivedMsg As Object = mySocket4MTA.ReceiveDATA()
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
                Dim receivedMsg As Object = mySocket4MTA.ReceiveDATA()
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
        Private Function modBCCSubject(ByVal bccData As String) As String
            Dim myLabel As String = myBccConnectInfo.BccLabel
            Dim modData As String = bccData

            ' An empty label leaves the message unchanged.
            If (myLabel.Length > 0) Then
                Dim sendEncode As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-2022-JP")
                Dim b64SubjHead As String = System.Convert.ToBase64String(sendEncode.GetBytes(myLabel))

                Dim elm As String = ""
                ' Any exception leaves modData as the unlabelled message, so the copy is still
                ' sent.
                Try
                    ' Only the first case-sensitive "Subject: " is located.
                    Dim subjIdx As Integer = bccData.IndexOf("Subject: ")
                    If subjIdx >= 0 Then
                        Dim cnsquence As Integer = bccData.IndexOf(vbCrLf, subjIdx)
                        If (cnsquence >= 0) Then
                            ' Mid is 1-based, hence subjIdx + 1, and the length stops before the
                            ' CRLF. For "Subject: Hi" at index 40 with CRLF at 51, this takes the
                            ' 11 characters "Subject: Hi".
                            elm = Mid(bccData, subjIdx + 1, cnsquence - subjIdx)
                            ' Puts the label as a Base64 encoded word in front of the original
                            ' subject text, separated by a space.
                            Dim rplmsg As String = Replace(elm, "Subject: ", "Subject: " & "=?ISO-2022-JP?B?" & b64SubjHead & "?= ")

                            ' Replace swaps every identical copy of that line anywhere in the
                            ' message, not only the header line.
                            modData = Replace(bccData, elm, rplmsg)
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

            mySocket4MTA.SendData(modBCCSubject(env.Message.GetOriginalSrc))

            Do
                Dim receivedMsg As Object = mySocket4MTA.ReceiveDATA()
                errorLog(receivedMsg, ErrorMsg.er_DEBUG)
                Dim nxtStatus As Integer = myStatusMachine4Send.dcsnStTable(receivedMsg)
                ' A return to ph_Init means the message was accepted and the state table is back
                ' at the phase the next prcReset expects.
                If nxtStatus = StatusMachine4Send.ph_Init Then
                    Exit Do
                ElseIf nxtStatus <> StatusMachine4Send.ph_Data Then
                    Return -1
                End If
            Loop
            Return 0
        End Function

    End Class


End Namespace
