' Regular-expression string helpers for chat and attachment text. They strip HTML tags, add one to
' point heights in inline styles, pull a name out of a "[File: ... - size]" marker, drop a "(n)"
' copy counter from file names, and read a CSS url(...) value. Each method is static and
' independent of the others.
Imports System.Text.RegularExpressions

Public Class RegexHelper

    Public Shared Function RemoveHTMLTag(html As String) As String
        ' Only all-lowercase or all-uppercase <br> becomes a line break. Everything from "<" to
        ' the nearest ">" is then deleted, and entities other than &nbsp; are left as they are.
        ' Example: "a<br><b>x</b>" gives "a", CrLf, "x".
        html = html.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
        Return System.Text.RegularExpressions.Regex.Replace(html, "<.*?>", "")
    End Function

    ''' <summary>
    ''' Increases the height of the style tag (height:ppt) by 1.
    ''' </summary>
    ''' <param name="style"></param>
    ''' <returns></returns>
    Public Shared Function IncreaseStyleHeight(style As String) As String
        ' Every height in the string is rewritten and each whole match is replaced, so "HEIGHT :
        ' 10pt" becomes "height:11pt" with its spacing and case normalised.
        Dim regex As New Regex("height\s*:\s*(?<val>\d*)pt", RegexOptions.IgnoreCase)
        style = regex.Replace(style, AddressOf IncreaseValue)
        Return style
    End Function

    ''' <summary>
    ''' The number is converted with CDbl under the current culture. If conversion fails, the
    ''' exception is swallowed and the function returns Nothing, which Regex.Replace treats as an
    ''' empty replacement for that match.
    ''' </summary>
    Private Shared Function IncreaseValue(ByVal m As Match) As String
        Try
            If m.Success Then
                Return String.Format("height:{0}pt", CDbl(m.Groups("val").Value) + 1)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' +/- "[File: AttachmentName - Size" 
    ''' </summary>
    ''' <param name="content"></param>
    ''' <returns></returns>
    Public Shared Function FileName(content As String) As String
        Dim rContent As String = content
        ' The filename group is greedy, so it extends to the last "-" before the closing bracket;
        ' e.g. "[File: my-doc.txt - 2 KB]" gives "my-doc.txt". Without a match the input is
        ' returned unchanged.
        Dim m As Match = Regex.Match(content, "\[File:(?<filename>.*)-\s*.*\]", RegexOptions.IgnoreCase)
        If m.Success Then
            rContent = m.Groups("filename").Value.Trim()
        End If
        Return rContent
    End Function

    Public Shared Function CountFileName(filename As String) As String
        Dim rContent As String = filename
        ' Rebuilds the name from the text before the counter plus the original extension. Example:
        ' "report (2).pdf" splits into "report ", "(2)" and ".pdf", and the method returns
        ' "report.pdf".
        Dim m As Match = Regex.Match(filename, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)
        If m.Success Then
            rContent = m.Groups("filename").Value.Trim() + IO.Path.GetExtension(filename)
        End If
        Return rContent
    End Function

    Public Shared Function RegexMatch(pattern As String, input As String) As Boolean
        ' The pattern comes first and the input second, and matching ignores case.
        Return Regex.Match(input, pattern, RegexOptions.IgnoreCase).Success
    End Function

    Public Shared Function GetBackgroundImageUrl(html As String) As String
        Dim url As String
        ' Takes the first url(...) up to the first ")" and strips all quote characters, e.g.
        ' "background:url( 'a.png' )" gives "a.png"; with no match the result is Nothing.
        Dim m As Match = Regex.Match(html, "url\(\s*(?<url>.*?)\)", RegexOptions.IgnoreCase)
        If m.Success Then
            url = m.Groups("url").Value.Trim().Replace("""", "").Replace("'", "")
        End If

        Return url
    End Function

End Class
