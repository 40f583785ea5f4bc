Imports System.Text.RegularExpressions
Imports OM.Common

Public Class ChatCommandFunc
    Public Shared Function ConvertToArray(ByVal message As String) As String()
        Try
            Dim _params As String() = Nothing
            Dim match As Match
            Dim c_at As Char = "@"c
            Dim isBroadCast As Boolean
            ' A leading @ marks a broadcast and is stripped before tokenizing. An empty message
            ' throws here, and the Catch logs it and returns Nothing.
            If message(0) = c_at Then
                message = message.Substring(1)
                isBroadCast = True
            End If
            message = message.Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "")
            ' Tokens are a whole anchor element, double-quoted text with no quote, pipe, caret or
            ' < inside, or any run of non-whitespace. For example, `kick "bad user" x` gives kick,
            ' "bad user" and x, with the quotes kept.
            Dim regex As New Regex("(<a[^>]*>([^<]+)</a>)|(""[^""|^<]*"")|([^\s]+)",
                                   RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled Or
                                   RegexOptions.IgnorePatternWhitespace)
            Dim matches As MatchCollection = regex.Matches(message)
            ' With no tokens and no @, the result stays Nothing.
            If matches.Count > 0 Then
                Dim prefix As Int16 = 0
                ReDim _params(matches.Count - 1)
                If isBroadCast Then
                    prefix = 1
                    ' Resized one larger so slot 0 holds the @ and the matches shift by one.
                    ReDim _params(matches.Count)
                    _params(0) = c_at
                End If
                ' Each match's full text, including quotes or anchor markup, is stored in order
                ' after any @ slot.
                For i As Int16 = 0 To matches.Count - 1
                    match = matches(i)
                    _params(i + prefix) = match.Value
                Next
            ElseIf isBroadCast Then
                ' A message that was only "@" yields the one-element array {"@"}.
                ReDim _params(0)
                _params(0) = c_at
            End If
            Return _params
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so the result is an Object, or Nothing when the Catch runs.
    ''' </summary>
    Public Shared Function ReplaceParagraphTag(ByVal [msg] As String)
        Try
            ' Also turns a quoted single space inside <A> after /p into an empty quoted value.
            Return [msg].Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "").Replace(
                    "/p <A>"" ""</A>", "/p <A>""""</A>")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
