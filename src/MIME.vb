' Decodes MIME encoded words found in mail headers, in either the Q (quoted-printable style) or
' the B (Base64) form. HeaderDecode scans a header with a regular expression and hands each match
' to HeaderReplacer, which picks QuotedDecode or the string overload of Base64Decode by the
' encoding letter. Both of those first turn the payload into raw bytes and only then convert the
' bytes to text with Encoding.GetEncoding, so the charset name must be one the runtime recognises
' or GetEncoding throws.
Imports System
Imports System.Text
Imports System.Text.RegularExpressions

Public Class MIME
    '===
    '> Quoted-Printable文字列のデコード
    ' 引数
    ' enctype : エンコード方式("iso-2022-jp" など)
    ' src     : Quoted-Printable文字列
    ' 戻り値
    ' String  : デコード後の文字列
    '< Quoted-Printable文字列のデコード
    '===
    Public Function QDecode(ByVal src As String) As Byte()
        Dim dst As Byte() = New Byte(src.Length) {}
        Dim pos As Integer = 0
        Dim chr As String

        Dim i As Integer = 0
        For i = 0 To src.Length
            chr = src.Substring(i, 1)

            ' An "=" introduces one byte written as two hex digits, so "=41" becomes 0x41.
            If chr.Equals("=") Then
                dst(pos) = Convert.ToByte(src.Substring(i + 1, 2), 16)
                ' Moves the index past the two hex digits just parsed so they are not read again
                ' as literal characters.
                i += 2
            ElseIf chr.Equals("_") Then
                ' In Q encoding an underscore stands for a space, so it becomes byte 0x20.
                dst(pos) = Convert.ToByte(" "c)
            Else
                ' Any other character is copied through as its single ASCII byte.
                Encoding.ASCII.GetBytes(src, i, 1, dst, pos)
            End If

            i += 1
            pos += 1
        Next
        Return dst
    End Function

    Public Function QuotedDecode(ByVal enctype As String, ByVal src As String) As String
        Return Encoding.GetEncoding(enctype).GetString(QDecode(src))
    End Function

    '===
    '> Base64文字列のデコード
    ' 引数
    ' enctype : エンコード方式("iso-2022-jp" など)
    ' src     : Base64文字列
    ' 戻り値
    ' String  : デコード後の文字列
    '< Base64文字列のデコード
    '===
    Public Function Base64Decode(ByVal src As String) As Byte()
        ' Convert.FromBase64String throws FormatException on malformed input, and nothing on this
        ' path catches it.
        Return Convert.FromBase64String(src)
    End Function

    Public Function Base64Decode(ByVal enctype As String, ByVal src As String) As String
        Return Encoding.GetEncoding(enctype).GetString(Base64Decode(src))
    End Function

    '===
    '> ヘッダでエンコードされた文字列のデコード
    ' 引数
    ' mat    : 正規表現の結果オブジェクト
    ' 戻り値
    ' String : デコード後の文字列
    '< ヘッダでエンコードされた文字列のデコード
    '===
    Public Function HeaderReplacer(ByVal mat As Match) As String
        Dim enctype As String = mat.Groups(0).ToString()

        ' The encoding letter is compared case-insensitively, and anything other than "q" takes
        ' the Base64 path.
        If mat.Groups(1).ToString().ToLower() = "q" Then
            Return QuotedDecode(enctype, mat.Groups(2).ToString())
        Else
            Return Base64Decode(enctype, mat.Groups(2).ToString())
        End If
    End Function

    '===
    '> ヘッダでエンコードされた文字列をデコード
    ' 引数
    ' src    : エンコーディングされたヘッダ
    '          ex) =?iso-2022-jp?B?YWJjZGVmZ2hpamtsbW5vcHFyc3R1dnd4eXokJCU=?=
    ' 戻り値
    ' String : デコード後の文字列
    '< ヘッダでエンコードされた文字列のデコード
    '===
    Public Function HeaderDecode(ByVal src As String)
        Return Regex.Replace(src, "=\\?([^\\?]+)\\?([qQbB])\\?([^\\?]+)\\?=", _
                             AddressOf HeaderReplacer)
    End Function

End Class
