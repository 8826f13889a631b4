Namespace rentanor
    ''' <summary>
    ''' One mail from the client: the address of its MAIL FROM and the message sent after DATA.
    ''' </summary>
    Public Class Envelope
        Public Property Sender As String = ""
        Public Property Message As New MailSource
    End Class

    ''' <summary>
    ''' The message as the client sent it, up to and including the final "." line.
    ''' </summary>
    Public Class MailSource
        Private mySrc As New System.Text.StringBuilder()

        Public Sub AddLine(ByVal line As String)
            mySrc.Append(line)
        End Sub

        Public Function GetOriginalSrc() As String
            Return mySrc.ToString()
        End Function
    End Class
End Namespace
