''' <summary>
''' 設定ファイル
''' </summary>
Public Class cls_Log

    ''' <summary>
    ''' ini形式のファイルから[Section]のKeyの値を読込、無ければDefaultを返す
    ''' </summary>
    Public Function LogFileRead(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
        ' Only lines after a header equal to "[Section]" are searched, so keys that come before
        ' any header never match.
        Dim blnSection As Boolean = False

        ' Encoding.Default is the system ANSI code page, and a missing file throws from
        ' ReadAllLines instead of returning DefaultValue.
        For Each strLine As String In System.IO.File.ReadAllLines(FileName, System.Text.Encoding.Default)
            strLine = strLine.Trim
            If strLine.StartsWith("[") Then
                ' Each new header resets the flag, which ends the match at the next section, for
                ' example "[OTHER]" after "[DEMO]".
                blnSection = (strLine = "[" & Section & "]")
            ElseIf blnSection AndAlso strLine.Contains("=") Then
                ' The key is the text before the first "=" and the value is the rest, so
                ' "DB=server=demo;" gives "server=demo;". The first matching line wins.
                If strLine.Substring(0, strLine.IndexOf("=")).Trim = Key Then
                    Return strLine.Substring(strLine.IndexOf("=") + 1).Trim
                End If
            End If
        Next

        Return DefaultValue
    End Function
End Class
