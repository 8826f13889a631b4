''' <summary>
''' Calls the rentanor helpers directly with fixed input and checks the results: the licence check
''' in an empty folder, decoding of B and Q encoded words in a header, MD5 and HMAC-MD5 digests, ini
''' round trips, log filtering by level, and the send state machine's phase changes.
''' </summary>
Public Class RentanorTests
    <Fact>
    Public Sub CheckLicenseIsFalseInAFolderWithoutLicenceFile()
        Dim before As String = Environment.CurrentDirectory
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        Try
            Environment.CurrentDirectory = folder
            Assert.False(New rentanor.License().checkLicense())
        Finally
            ' The working directory is restored in Finally, so later tests that use relative paths
            ' do not run in the temporary folder.
            Environment.CurrentDirectory = before
        End Try
    End Sub

    <Fact>
    Public Sub HeaderDecodeTurnsBAndQWordsIntoText()
        ' Each word is decoded with its own charset; in the Q word '_' becomes a space and '=E9'
        ' the byte E9. Text outside the words, including the trailing '!', is kept.
        Assert.Equal("Re: テスト and Café au lait!",
                     rentanor.MimeDecode.HeaderDecode("Re: =?ISO-2022-JP?B?GyRCJUYlOSVIGyhC?= and =?ISO-8859-1?Q?Caf=E9_au_lait?=!"))
    End Sub

    <Fact>
    Public Sub AuthLogGivesPublishedMD5AndHMACMD5()
        Dim al As New rentanor.AuthLog
        ' RFC 1321 and RFC 2104.
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", al.getMD5Hash("abc"))
        Assert.Equal("750C783E6AB0B503EAA86E310A5DB738", al.getHMACMD5("what do ya want for nothing?", "Jefe"))
    End Sub

    <Fact>
    Public Sub IniFileGivesBackWhatItPutAndTheDefaultForAMissingKey()
        Dim ini As New rentanor.IniFile
        Dim iniName As String = Environment.CurrentDirectory & "\test.ini"
        ini.PutIni("BCCsender", "BccLabel", "old", iniName)
        ' Writing the key a second time must replace the first value.
        ini.PutIni("BCCsender", "BccLabel", "[BCC]", iniName)
        Assert.Equal("[BCC]", ini.GetIni("BCCsender", "BccLabel", "", iniName))
        Assert.Equal("none", ini.GetIni("BCCsender", "BccMail", "none", iniName))
    End Sub

    <Fact>
    Public Sub ErrorMsgKeepsNoMessageAboveItsLevel()
        Dim em As New rentanor.ErrorMsg(Nothing)
        em.ErrLevel = rentanor.ErrorMsg.er_DETAIL
        em.errLog("info" & vbCrLf, rentanor.ErrorMsg.er_INFO)
        em.errLog("detail" & vbCrLf, rentanor.ErrorMsg.er_DETAIL)
        em.errLog("debug" & vbCrLf, rentanor.ErrorMsg.er_DEBUG)
        ' With ErrLevel at er_DETAIL, the INFO and DETAIL messages are kept and DEBUG is dropped,
        ' so the file holds two lines in call order.
        em.writeLog("level.log")
        Assert.Equal("info" & vbCrLf & "detail" & vbCrLf, IO.File.ReadAllText("level.log"))
    End Sub

    <Fact>
    Public Sub StatusMachineKeepsPhaseOnContinuationAndStartsAgainAfterARefusal()
        Dim sm As New rentanor.StatusMachine4Send
        Assert.Equal(rentanor.StatusMachine4Send.ph_Init, sm.dcsnStTable("250-reset" & vbCrLf))
        Assert.Equal(rentanor.StatusMachine4Send.ph_Reset, sm.dcsnStTable("250 reset" & vbCrLf))
        Assert.Equal(-1, sm.dcsnStTable("550 no" & vbCrLf))
        ' The refusal returned -1 and went back to ph_Init, so this 250 leads to ph_Reset again,
        ' as at the start.
        Assert.Equal(rentanor.StatusMachine4Send.ph_Reset, sm.dcsnStTable("250 reset" & vbCrLf))
        Assert.Equal(-1, sm.dcsnStTable(Nothing))
    End Sub
End Class
