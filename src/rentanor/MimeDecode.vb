Imports System
Imports System.Text
Imports System.Text.RegularExpressions

Namespace rentanor
''' <summary>
''' Shared forms of the decoders; HeaderDecode is the entry point, and QuotedDecode and
''' HeaderReplacer are private.
''' </summary>
Public Class MimeDecode
    '===
    '> Quoted-Printable文字列のデコード
    ' 引数
    ' enctype : エンコード方式("iso-2022-jp" など)
    ' src     : Quoted-Printable文字列
    ' 戻り値
    ' String  : デコード後の文字列
    '< Quoted-Printable文字列のデコード
    '===
    Public Shared Function QDecode(ByVal src As String) As Byte()
        ' Each character or "=XX" triplet yields one byte, so the output never exceeds the input
        ' length. Surplus slots are cut off before the return, e.g. "=41=42" (6 chars) gives 41 42.
        Dim dst As Byte() = New Byte(src.Length - 1) {}
        Dim pos As Integer = 0
        Dim chr As String

        Dim i As Integer = 0
        For i = 0 To src.Length - 1
            chr = src.Substring(i, 1)

            If chr.Equals("=") Then
                ' Throws FormatException unless two hex digits follow "=", and Substring throws
                ' when fewer than two characters remain.
                dst(pos) = Convert.ToByte(src.Substring(i + 1, 2), 16)
                ' Skips the two hex digits, and Next then moves past them.
                i += 2
            ElseIf chr.Equals("_") Then
                ' In encoded-word Q text an underscore stands for a space (0x20).
                dst(pos) = Convert.ToByte(" "c)
            Else
                Encoding.ASCII.GetBytes(src, i, 1, dst, pos)
            End If

            pos += 1
        Next
        ReDim Preserve dst(pos - 1)
        Return dst
    End Function

    Private Shared Function QuotedDecode(ByVal enctype As String, ByVal src As String) As String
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
    Public Shared Function Base64Decode(ByVal src As String) As Byte()
        Return Convert.FromBase64String(src)
    End Function

    Public Shared Function Base64Decode(ByVal enctype As String, ByVal src As String) As String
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
    Private Shared Function HeaderReplacer(ByVal mat As Match) As String
        ' Group 1 is the charset, group 2 the Q/B letter and group 3 the encoded text, numbered as
        ' in the HeaderDecode pattern.
        Dim enctype As String = mat.Groups(1).ToString()

        If mat.Groups(2).ToString().ToLower() = "q" Then
            Return QuotedDecode(enctype, mat.Groups(3).ToString())
        Else
            Return Base64Decode(enctype, mat.Groups(3).ToString())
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
    Public Shared Function HeaderDecode(ByVal src As String) As String
        ' Matches "=?charset?Q|B?text?=" where neither charset nor text contains "?". Each match
        ' becomes decoded text and the surrounding text is unchanged.
        Return Regex.Replace(src, "=\?([^\?]+)\?([qQbB])\?([^\?]+)\?=", _
            AddressOf HeaderReplacer)
    End Function

End Class
End Namespace
