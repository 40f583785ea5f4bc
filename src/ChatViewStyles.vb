' Style sheets of the two chat designs (classic DefaultChatView and BubbleChatView) and the classic design's script.
Imports OM.Common
Imports OM.Common.Template

Public NotInheritable Class BubbleChatViewCSS
    Public Shared Function GetResetCSS() As String
        Return "html, body { margin: 0; padding: 0; } body { font-family: 'Segoe UI', Arial; font-size: 10pt; word-wrap: break-word; }" & vbCrLf &
               "pre { margin: 0; white-space: pre-wrap; font-family: inherit; } img { border: 0; } a { text-decoration: none; }"
    End Function

    Public Shared Function GetMainCSS() As String
        Return ".message { clear: both; margin: 4px 10px; } .message.sending { text-align: right; }" & vbCrLf &
               ".message .msg_body { display: inline-block; max-width: 75%; padding: 6px 10px; border-radius: 10px; text-align: left; background-color: " & OM.Common.Modcommon.FromColor(LEFT_BG_COLOR) & "; }" & vbCrLf &
               ".message.sending .msg_body { background-color: " & OM.Common.Modcommon.FromColor(RIGHT_BG_COLOR) & "; }" & vbCrLf &
               ".nickname, .currentusernickname { font-weight: bold; } .message-data-time, .msg_time { color: #999; font-size: 8pt; margin-left: 6px; }" & vbCrLf &
               ".bubble-emotion, .bullet { display: inline-block; vertical-align: bottom; } .starred { cursor: pointer; margin-left: 4px; }" & vbCrLf &
               ".reply_container { display: block; padding: 4px 8px; margin-bottom: 4px; border-radius: 4px; cursor: pointer; } .reply_name { font-weight: bold; }" & vbCrLf &
               ".dateheader, .todaydateheader { text-align: center; margin: 10px 0; color: " & OM.Common.Modcommon.FromColor(DATE_HEADER_COLOR) & "; }" & vbCrLf &
               ".msg_alertstatus_main { text-align: center; margin: 6px 0; } .radius_box { display: inline-block; padding: 3px 10px; border-radius: 10px; background: #f1f1f1; }" & vbCrLf &
               ".subject { text-align: center; font-weight: bold; margin: 6px 0; } .sep { height: 6px; } .selected { background-color: #d5ebfc; }"
    End Function

    Public Shared Function GetFileCSS() As String
        Return ".file_container { display: inline-block; } .file_format img, .small_file img { cursor: pointer; vertical-align: middle; }" & vbCrLf &
               ".filename { font-weight: bold; } .autodownloadfile, .downloadfile, .retryfile, .cancel_file { cursor: pointer; color: " & OM.Common.Modcommon.FromColor(LINK_FORE_COLOR) & "; }" & vbCrLf &
               ".meter-wrap { width: 160px; height: 4px; background: #ddd; } .meter-value { height: 4px; background: #0078ca; } .audio_file audio { width: 240px; }"
    End Function

    Public Shared Function GetThemeCSS() As String
        Return "body { background-color: " & OM.Common.Modcommon.FromColor(BACKGROUND_COLOR) & "; color: " & OM.Common.Modcommon.FromColor(FORE_COLOR) & "; }"
    End Function

    Public Shared Function GetGroupChatUserProfileCSS() As String
        Return ".uphoto { float: left; margin-right: 6px; } .uphoto img { width: 28px; height: 28px; border-radius: 14px; }"
    End Function

    Public Shared Function GetViewlogCSS() As String
        Return ".logdateheader, .todaylogdateheader { margin: 10px 0 4px; font-weight: bold; color: " & OM.Common.Modcommon.FromColor(DATE_HEADER_COLOR) & "; }" & vbCrLf &
               ".logfromname { font-weight: bold; padding: 4px 0; } .logfromname img { width: 24px; height: 24px; border-radius: 12px; vertical-align: middle; }" & vbCrLf &
               "#highlight_span, .highlight { background-color: yellow; }"
    End Function

    ''' <summary>Wider message column on large monitors.</summary>
    Public Shared Function GetBigMonitorCSS() As String
        Return "@media (min-width: 1400px) { .message .msg_body { max-width: 60%; } }"
    End Function
End Class

Public NotInheritable Class DefaultChatViewCSS
    Public Shared Function GetMainCSS() As String
        Return ".message { clear: both; padding: 2px 10px; } .msg_body { padding-left: 14px; }" & vbCrLf &
               ".nickname { font-weight: bold; color: " & OM.Common.Modcommon.FromColor(LEFT_HEADER_COLOR) & "; } .currentusernickname { font-weight: bold; color: " & OM.Common.Modcommon.FromColor(RIGHT_HEADER_COLOR) & "; }" & vbCrLf &
               ".msg_time, .message-data-time { float: right; color: #999; font-size: 8pt; } .bullet, .status { display: inline-block; width: 12px; }" & vbCrLf &
               ".reply_container { display: block; padding: 4px 8px; margin: 2px 0 4px 14px; cursor: pointer; } .reply_name { font-weight: bold; }" & vbCrLf &
               ".datebox, .todaydatebox, .yesterdaydatebox { text-align: center; margin: 10px 0; color: " & OM.Common.Modcommon.FromColor(DATE_HEADER_COLOR) & "; } .dashedline { border-top: 1px dashed #ccc; }" & vbCrLf &
               ".msg_alertstatus_main { text-align: center; margin: 6px 0; } .radius_box { display: inline-block; padding: 3px 10px; border-radius: 10px; background: #f1f1f1; }" & vbCrLf &
               ".starred { cursor: pointer; margin-left: 4px; } .sep { height: 4px; } .single_inline_block { display: inline-block; } .single_inline { display: inline; } .selected { background-color: #d5ebfc; }"
    End Function

    Public Shared Function GetFileCSS() As String
        Return BubbleChatViewCSS.GetFileCSS() & vbCrLf & ".fsep { height: 2px; } .filebullet { vertical-align: top; } .openfile { cursor: pointer; }"
    End Function

    Public Shared Function GetGroupChatUserProfileCSS() As String
        Return BubbleChatViewCSS.GetGroupChatUserProfileCSS()
    End Function

    Public Shared Function GetViewlogCSS() As String
        Return BubbleChatViewCSS.GetViewlogCSS() & vbCrLf & ".logdate, .logdateorange { font-size: 8pt; color: #999; } .logdateorange { color: #f7941d; }"
    End Function

    Public Shared Function GetCommonCSS() As String
        Return "body { background-color: " & OM.Common.Modcommon.FromColor(BACKGROUND_COLOR) & "; color: " & OM.Common.Modcommon.FromColor(FORE_COLOR) & "; }" & vbCrLf &
               "a { color: " & OM.Common.Modcommon.FromColor(LINK_FORE_COLOR) & "; }"
    End Function
End Class

''' <summary>The classic design runs the same page script as the bubble design (the page functions the program invokes).</summary>
Public NotInheritable Class DefaultChatViewJS
    Public Shared Function GetMainJS(Optional isViewLog As Boolean = False) As String
        Return BubbleChatViewJS.GetMainJS() & vbCrLf & PageScriptJS.GetJS(isViewLog)
    End Function
End Class
