Namespace rentanor
    ''' <summary>
    ''' The phases of one archive copy's SMTP exchange: RSET, MAIL, RCPT, DATA and the message.
    ''' </summary>
    Public Class StatusMachine4Send
        Public Shared ph_Init As Integer = 0
        Public Shared ph_Reset As Integer = 1
        Public Shared ph_Mail As Integer = 2
        Public Shared ph_Rcpt As Integer = 3
        Public Shared ph_Data As Integer = 4

        Private myPhase As Integer = ph_Init

        ''' <summary>
        ''' The phase that the server's reply leads to. A continuation line ("250-") keeps the
        ''' phase. Any reply that the phase does not expect, or Nothing, returns -1, which no step
        ''' accepts, and starts again at ph_Init.
        ''' </summary>
        Public Function dcsnStTable(ByVal reply As String) As Integer
            If Mid(reply, 4, 1) = "-" Then
                Return myPhase
            End If
            ' Nothing gives an empty code, which the Else below refuses.
            Dim code As String = Left(reply, 3)
            If myPhase = ph_Init AndAlso code = "250" Then
                myPhase = ph_Reset
            ElseIf myPhase = ph_Reset AndAlso code = "250" Then
                myPhase = ph_Mail
            ElseIf myPhase = ph_Mail AndAlso (code = "250" OrElse code = "251") Then
                myPhase = ph_Rcpt
            ElseIf myPhase = ph_Rcpt AndAlso code = "354" Then
                myPhase = ph_Data
            ElseIf myPhase = ph_Data AndAlso code = "250" Then
                myPhase = ph_Init
            Else
                myPhase = ph_Init
                Return -1
            End If
            Return myPhase
        End Function
    End Class
End Namespace
