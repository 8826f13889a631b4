' Ties a license to the machine by taking the first non-empty MAC address reported by WMI and
' passing it with cnstLcKey to AuthLog.getHMACMD5, then using that result as a file name.
' createLicenseFile creates an empty file with that name and ".bcc" in the current directory.
' checkLicense looks for a file of exactly that name there, so both calls need the same working
' directory, the same key and the same first adapter address.
Imports System
Imports System.IO
Imports System.Management

Namespace rentanor
Public Class License
    Public Shared cnstLcKey As String = "rentanor20090217"

    ''' <summary>
    ''' The same extension is used both for the file that is created and for the search, which keeps
    ''' the two matched.
    ''' </summary>
    Private extType As String = ".bcc"

    'NICのMACアドレスを取得する
    Private Function EnumNetworkAdapters()
        Dim macAd As String  '戻り値となるMACアドレス
        ' The query returns only adapter configurations that report a MAC address. The first
        ' non-empty value is returned, and an empty string comes back when none qualify.
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE MACAddress is not null")
        Dim collection As ManagementObjectCollection = searcher.Get
        Dim obj As ManagementObject

        macAd = ""

        For Each obj In collection
            macAd = obj("MacAddress").ToString
            If macAd.Length > 0 Then
                Return CType(macAd, Object)
            End If
        Next obj

        Return macAd
    End Function

    Public Function createCode()
        Dim msg As String = EnumNetworkAdapters()

        Dim al As New AuthLog
        Dim str As String = al.getHMACMD5(msg, cnstLcKey)

        Return str
    End Function

    Public Sub createLicenseFile()
        Dim LicenceName As String = createCode()

        Dim fs As FileStream = Nothing
        Try
            Try
                Dim path As String = Environment.CurrentDirectory
                ' File.Create leaves the file empty. Only the file's name carries the license, and
                ' nothing is written into it.
                fs = File.Create(path & "\" & LicenceName & extType)
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                End If
            End Try
        Finally
            If fs IsNot Nothing Then
                CType(fs, IDisposable).Dispose()
            End If
        End Try
    End Sub

    Public Function checkLicense() As Boolean
        checkLicense = False
        Dim LicenceName As String = createCode()

        Dim path As String = Environment.CurrentDirectory
        Dim files As String() = Directory.GetFiles(path, "*" & extType)

        For Each file As String In files
            ' The path is cut at its last backslash so that only the file name is compared, e.g.
            ' "C:\app\abc.bcc" gives "abc.bcc". String.Equals makes that comparison
            ' case-sensitive.
            Dim dotPos As Integer = file.LastIndexOf("\")
            Dim fileName As String = file.Substring(dotPos + 1)
            If (LicenceName & extType).Equals(fileName) Then
                checkLicense = True
                Exit For
            End If
        Next
    End Function

End Class
End Namespace
