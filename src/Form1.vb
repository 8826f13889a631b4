''' <summary>
''' Checks for a licence when the form loads and, only if one is found, reads the relay settings
''' from BCCsender.ini beside the executable and starts one BccSendJob, which closing the form
''' stops. The job lives in a field so the FormClosed handler can reach it; it stays Nothing when
''' the licence check fails, which that handler tests for.
''' </summary>
Public Class Form1
    Private myBccSendJob As rentanor.BccSendJob = Nothing

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim lc As New rentanor.License
        If Not lc.checkLicense() Then
            MessageBox.Show("No licence was found.", Me.Text)
            Me.Close()
            ' Return keeps startBccSendJob from running after Close.
            Return
        End If
        startBccSendJob()
    End Sub

    ''' <summary>
    ''' Reads the settings from BCCsender.ini beside the executable and starts the send job.
    ''' </summary>
    Friend Sub startBccSendJob()
        Dim ini As New rentanor.IniFile
        Dim iniName As String = IO.Path.GetDirectoryName(Me.GetType().Assembly.Location) & "\BCCsender.ini"
        Dim info As New rentanor.BccConnectInfo
        info.BccSMTPIp = ini.GetIni("BCCsender", "BccSMTPIp", "", iniName)
        info.BccSMTPPort = ini.GetIni("BCCsender", "BccSMTPPort", "25", iniName)
        info.BccAccount = ini.GetIni("BCCsender", "BccAccount", "", iniName)
        info.BccPswd = ini.GetIni("BCCsender", "BccPswd", "", iniName)
        info.BccLabel = ini.GetIni("BCCsender", "BccLabel", "", iniName)
        info.BccMail = ini.GetIni("BCCsender", "BccMail", "", iniName)

        Dim errMsg As New rentanor.ErrorMsg(Me)
        ' CInt throws if ErrLevel or LocalPort holds text that is not a number; missing keys give
        ' level 1 and port 10025.
        errMsg.ErrLevel = CInt(ini.GetIni("BCCsender", "ErrLevel", "1", iniName))

        myBccSendJob = New rentanor.BccSendJob(info, CInt(ini.GetIni("BCCsender", "LocalPort", "10025", iniName)), errMsg)
        myBccSendJob.Start()
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If myBccSendJob IsNot Nothing Then
            myBccSendJob.Stop()
        End If
    End Sub
End Class
