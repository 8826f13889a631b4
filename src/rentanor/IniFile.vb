' Wraps the Win32 private-profile API so that settings can be read from and written to an INI file
' by section, key and file name. GetIni reads through a fixed-size string buffer and cuts the
' result at the first null character, while PutIni writes straight through. The ANSI entry points
' are declared, so strings are marshalled in the system code page.
Namespace rentanor
Public Class IniFile
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' 自身が扱う設定ファイル用のiniを取得する
    ''' </summary>
    ''' <param name="ApName">【入】アプリケーション名</param>
    ''' <param name="KeyName">【入】キー名</param>
    ''' <param name="Defaults">【入】省略時の値</param>
    ''' <param name="Filename">【入】ファイル名</param>
    ''' <returns>取得したinfの値</returns>
    ''' <remarks></remarks>
    Public Function GetIni(ByVal ApName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal Filename As String) As String

        Dim Buffer As String
        ' The value comes back through this buffer of 255 spaces, and the API truncates longer
        ' values to fit the size passed with it.
        Buffer = Space(255)
        GetPrivateProfileString(ApName, KeyName, Defaults, Buffer, Len(Buffer), Filename)
        ' The API ends the value with a null, so the text before the first Chr(0) is the result.
        ' For example, "abc" plus a null gives "abc". When the key is absent, Defaults is copied
        ' in instead.
        GetIni = Left(Buffer, InStr(Buffer, Chr(0)) - 1)

    End Function

    ''' <summary>
    ''' 自身が扱う設定ファイル用のiniを設定する
    ''' </summary>
    ''' <param name="ApName">【入】アプリケーション名</param>
    ''' <param name="KeyName">【入】キー名</param>
    ''' <param name="Param">【入】保存する値</param>
    ''' <param name="Filename">【入】ファイル名</param>
    ''' <remarks></remarks>
    Public Sub PutIni(ByVal ApName As String, ByVal KeyName As String, ByVal Param As String, ByVal Filename As String)
        WritePrivateProfileString(ApName, KeyName, Param, Filename)
    End Sub

End Class
End Namespace
