Namespace rentanor
    ''' <summary>
    ''' Sends and receives text on one connected socket. Each character stands for one byte
    ''' (ISO-8859-1), so 8-bit mail passes unchanged.
    ''' </summary>
    Public Class SocketSR
        Private mySocket As System.Net.Sockets.Socket
        Private myEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        Private myReceived As String = ""

        Public Sub New(ByVal sock As System.Net.Sockets.Socket)
            mySocket = sock
        End Sub

        Public Sub SendData(ByVal data As String)
            mySocket.Send(myEncoding.GetBytes(data))
        End Sub

        ''' <summary>
        ''' The next line with its CRLF, or Nothing once the peer has closed.
        ''' </summary>
        Public Function ReceiveDATA() As String
            Dim buf(4095) As Byte
            Do While myReceived.IndexOf(vbLf) < 0
                Dim count As Integer = mySocket.Receive(buf)
                If count = 0 Then
                    Return Nothing
                End If
                myReceived &= myEncoding.GetString(buf, 0, count)
            Loop
            Dim lineEnd As Integer = myReceived.IndexOf(vbLf) + 1
            ReceiveDATA = myReceived.Substring(0, lineEnd)
            myReceived = myReceived.Substring(lineEnd)
        End Function
    End Class
End Namespace
