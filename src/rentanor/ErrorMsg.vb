' Buffers log text in memory and later writes it to a file in the executable's folder. errLog
' keeps only messages whose level is at or below ErrLevel, and writeLog saves everything kept so
' far, since the buffer is never cleared.
Namespace rentanor
Public Class ErrorMsg
    Public Shared er_INFO As Integer = 1
    Public Shared er_DETAIL As Integer = 2
    Public Shared er_DEBUG As Integer = 3

    Private m_errLevel As Integer = er_INFO
    Private myForm As Form1
    Private errorMsg As New System.Text.StringBuilder()

    'コンストラクタ
    Public Sub New(ByVal frm As Form1)
        myForm = frm
        m_errLevel = er_INFO
    End Sub
    Public Delegate Sub ErrWriteDelegate(ByVal msg As String)

    Public Property ErrLevel() As Integer
        Get
            Return m_errLevel
        End Get
        Set(ByVal Value As Integer)
            m_errLevel = Value
        End Set
    End Property

    Public Property MyTargetForm() As Form1
        Get
            Return myForm
        End Get
        Set(ByVal Value As Form1)
            myForm = Value
        End Set
    End Property

    Public Sub errLog(ByVal msg As String, ByVal myMsgLvl As Integer)
        ' A lower number means a more important message. At er_INFO (1), an er_DETAIL (2) message
        ' is dropped.
        If myMsgLvl <= m_errLevel Then
            ' Messages are joined with no separator, so callers supply their own line breaks.
            errorMsg.Append(msg)
        End If
    End Sub

    Public Sub writeLog(ByVal fileName As String)
        Try
            Dim myExecutablePath As String = Application.ExecutablePath
            Dim myCurrentDirectory As String
            ' Keeps the path up to and including the last backslash, so C:\app\x.exe gives
            ' C:\app\.
            myCurrentDirectory = myExecutablePath.Substring(0, myExecutablePath.LastIndexOf("\") + 1)
            ' False overwrites any existing file. Any exception is caught and ignored, so writeLog
            ' returns normally even when the file cannot be written.
            Dim sr As New IO.StreamWriter(myCurrentDirectory & fileName, False, _
                                     System.Text.Encoding.Default)
            sr.Write(errorMsg.ToString)
            sr.Flush()
            sr.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
