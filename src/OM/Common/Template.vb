' Theme colours of the program (light and dark), the chat background file name and the theme change event.
Imports System.Drawing.Drawing2D

Namespace Global.OM.Common

    ''' <summary>
    ''' Shared theme state: IS_DARK_THEME and TEMPLATE_FILE_NAME are the inputs and the colour
    ''' fields below are the outputs, and the two only agree after Init (or
    ''' RaiseEvent_OnThemeChange) has run following a change of either input.
    ''' </summary>
    Public Module Template

        ''' <summary>
        ''' Raised only by RaiseEvent_OnThemeChange, after Init, so a handler that repaints already
        ''' reads the new colours.
        ''' </summary>
        Public Event OnThemeChange()

        ''' <summary>
        ''' Changing this alone recolours nothing; call RaiseEvent_OnThemeChange (or Init)
        ''' afterwards.
        ''' </summary>
        Public IS_DARK_THEME As Boolean = False
        ''' <summary>
        ''' Empty or Nothing means no chat background file; within this module only
        ''' SetChatToolbarColor reads it.
        ''' </summary>
        Public TEMPLATE_FILE_NAME As String = String.Empty

        ' Tab header background, tab header border, selected list background; row 0 light, row 1 dark.
        Public ReadOnly TEMPLATE_COLORS As Color(,) = {
            {ColorTranslator.FromHtml("#F3F3F3"), ColorTranslator.FromHtml("#D6D6D6"), ColorTranslator.FromHtml("#DDEEFF")},
            {ColorTranslator.FromHtml("#2D2D30"), ColorTranslator.FromHtml("#3F3F46"), ColorTranslator.FromHtml("#094771")}}

        ''' <summary>
        ''' Row of TEMPLATE_COLORS for the current theme: the dark theme gives TEMPLATE_COLORS(1, 2)
        ''' = #094771 for the selected list background, the same value Init gives ROW_SEL_BG_COLOR.
        ''' </summary>
        Public ReadOnly Property TEMPLATE_COLOR_INDEX As Integer
            Get
                Return If(IS_DARK_THEME, 1, 0)
            End Get
        End Property

        ' Name colours of the members of a group chat (HTML colours).
        Public ReadOnly USER_COLORS As String() = {"#C0392B", "#2874A6", "#1E8449", "#AF601A", "#7D3C98", "#117A65", "#B7950B", "#A93226", "#2E4053", "#D35400"}

        Public ROW_DASH_STYLE As DashStyle = DashStyle.Dot
        Public USER_GROUP_FONT As New Font("Segoe UI", 9, FontStyle.Bold)

        ''' <summary>
        ''' Init sets each of these. CHAT_TOOLBAR_COLOR is the one it sets through
        ''' SetChatToolbarColor, because that colour also depends on the background file.
        ''' </summary>
        Public BACKGROUND_COLOR, FORE_COLOR, LEFT_BG_COLOR, RIGHT_BG_COLOR, LEFT_HEADER_COLOR, RIGHT_HEADER_COLOR,
            LEFT_MENU_COLOR, HEADER_FORE_COLOR, HEADER_FORE_COLOR2, HEADER_FORE_COLOR3, LINK_FORE_COLOR, LIGHT_COLOR,
            ALERT_COLOR, STATUS_COLOR, DISABLED_COLOR, LINE_SEP_COLOR, CONTROL_SEP_COLOR, PANEL_SPLIT_COLOR,
            CONTROL_CAPTION_COLOR, STYLE_CONTROL_LEFT_BG_COLOR, STYLE_CONTROL_FORE_COLOR, USER_NAME_BG_COLOR,
            SEARCH_BOX_COLOR, PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR, PERSONAL_MESSAGE_FORE_COLOR, PERSONAL_MESSAGE_BG_COLOR,
            ROW_SEL_BG_COLOR, ROW_SEL_BG_DOT_COLOR, ROW_SEL_FORE_COLOR, ROW_SEL_FORE_COLOR2, ROW_SEL_FORE_DEACTIVE_COLOR,
            ROW_GROUP_FORE_COLOR, ROW_OFFINE_GROUP_FORE_COLOR, ACTIVE_BG_COLOR, INACTIVE_BG_COLOR, POPUP_BG_COLOR,
            POPUP_INACTIVE_BG_COLOR, POPUP_BORDER_COLOR, CHAT_TAB_FORE_COLOR, CHAT_SENDBOX_COLOR, CHAT_TOOLBAR_COLOR,
            CHAT_TOOLBAR_LINE_COLOR, DATE_HEADER_COLOR, EDIT_BG_COLOR, EDIT_BORDER_COLOR, REPLY_BG_COLOR,
            REPLY_LEFT_COLOR, FORWARD_LEFT_COLOR, CHAT_NAME_HEADER, CHAT_TAB_SEP, CHAT_TAB_SEP2 As Color

        ''' <summary>
        ''' A module's Sub New is its shared constructor: it runs once, before the first use of any
        ''' member, while IS_DARK_THEME still holds False, so the colours start as the light ones.
        ''' </summary>
        Sub New()
            Init()
        End Sub

        ''' <summary>Sets every colour from IS_DARK_THEME.</summary>
        Public Sub Init()
            ' Read once, so every colour in this pass follows the same theme even if the flag
            ' changes meanwhile.
            Dim d As Boolean = IS_DARK_THEME
            ' Picks the light or dark HTML string, then parses it: c("#FFFFFF", "#1E1E1E") gives
            ' #1E1E1E when d is True.
            Dim c = Function(light As String, dark As String) ColorTranslator.FromHtml(If(d, dark, light))
            BACKGROUND_COLOR = c("#FFFFFF", "#1E1E1E")
            FORE_COLOR = c("#000000", "#E6E6E6")
            LEFT_BG_COLOR = c("#FFFFFF", "#252526")
            RIGHT_BG_COLOR = c("#F7F7F7", "#1E1E1E")
            LEFT_HEADER_COLOR = c("#F3F3F3", "#2D2D30")
            RIGHT_HEADER_COLOR = c("#F3F3F3", "#2D2D30")
            LEFT_MENU_COLOR = c("#EDEDED", "#333337")
            HEADER_FORE_COLOR = c("#202020", "#F0F0F0")
            HEADER_FORE_COLOR2 = c("#404040", "#D0D0D0")
            HEADER_FORE_COLOR3 = c("#606060", "#C0C0C0")
            LINK_FORE_COLOR = c("#0066CC", "#4FA6FF")
            LIGHT_COLOR = c("#808080", "#9A9A9A")
            ALERT_COLOR = c("#D83B01", "#FF6A3D")
            STATUS_COLOR = c("#505050", "#BBBBBB")
            DISABLED_COLOR = c("#EBEBEB", "#3C3C3C")
            LINE_SEP_COLOR = c("#E1E1E1", "#3F3F46")
            CONTROL_SEP_COLOR = c("#D6D6D6", "#454545")
            PANEL_SPLIT_COLOR = c("#D6D6D6", "#3F3F46")
            CONTROL_CAPTION_COLOR = c("#404040", "#D0D0D0")
            STYLE_CONTROL_LEFT_BG_COLOR = c("#0078D7", "#0E639C")
            STYLE_CONTROL_FORE_COLOR = c("#000000", "#E6E6E6")
            USER_NAME_BG_COLOR = c("#F3F3F3", "#2D2D30")
            SEARCH_BOX_COLOR = c("#FFFFFF", "#3C3C3C")
            PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR = c("#0078D7", "#0E639C")
            PERSONAL_MESSAGE_FORE_COLOR = c("#606060", "#BBBBBB")
            PERSONAL_MESSAGE_BG_COLOR = c("#FFFFFF", "#3C3C3C")
            ROW_SEL_BG_COLOR = c("#DDEEFF", "#094771")
            ROW_SEL_BG_DOT_COLOR = c("#7FB2E5", "#2B79C2")
            ROW_SEL_FORE_COLOR = c("#000000", "#FFFFFF")
            ROW_SEL_FORE_COLOR2 = c("#404040", "#E0E0E0")
            ROW_SEL_FORE_DEACTIVE_COLOR = c("#808080", "#9A9A9A")
            ROW_GROUP_FORE_COLOR = c("#303030", "#E0E0E0")
            ROW_OFFINE_GROUP_FORE_COLOR = c("#909090", "#808080")
            ACTIVE_BG_COLOR = c("#0078D7", "#0E639C")
            INACTIVE_BG_COLOR = c("#AAAAAA", "#3F3F46")
            POPUP_BG_COLOR = c("#0078D7", "#0E639C")
            POPUP_INACTIVE_BG_COLOR = c("#AAAAAA", "#3F3F46")
            POPUP_BORDER_COLOR = c("#0078D7", "#0E639C")
            CHAT_TAB_FORE_COLOR = c("#303030", "#E0E0E0")
            CHAT_SENDBOX_COLOR = c("#FFFFFF", "#252526")
            CHAT_TOOLBAR_LINE_COLOR = c("#E1E1E1", "#3F3F46")
            DATE_HEADER_COLOR = c("#808080", "#9A9A9A")
            EDIT_BG_COLOR = c("#FFF8DC", "#3A3D41")
            EDIT_BORDER_COLOR = c("#E0C080", "#6A6D71")
            REPLY_BG_COLOR = c("#F0F0F0", "#2D2D30")
            REPLY_LEFT_COLOR = c("#0078D7", "#4FA6FF")
            FORWARD_LEFT_COLOR = c("#6BB700", "#8BD100")
            CHAT_NAME_HEADER = c("#404040", "#D0D0D0")
            CHAT_TAB_SEP = c("#E1E1E1", "#3F3F46")
            CHAT_TAB_SEP2 = c("#D6D6D6", "#2D2D30")
            ' Called last, because CHAT_TOOLBAR_COLOR is not in the list above.
            SetChatToolbarColor()
        End Sub

        ''' <summary>The chat tool bar is transparent-looking over a chat background image, plain otherwise.</summary>
        Public Sub SetChatToolbarColor()
            ' With a background file the bar takes the chat background (#FFFFFF or #1E1E1E, as
            ' BACKGROUND_COLOR); without one it takes #F7F7F7 or #252526. Call this again whenever
            ' TEMPLATE_FILE_NAME changes.
            If String.IsNullOrEmpty(TEMPLATE_FILE_NAME) Then
                CHAT_TOOLBAR_COLOR = ColorTranslator.FromHtml(If(IS_DARK_THEME, "#252526", "#F7F7F7"))
            Else
                CHAT_TOOLBAR_COLOR = ColorTranslator.FromHtml(If(IS_DARK_THEME, "#1E1E1E", "#FFFFFF"))
            End If
        End Sub

        Public Sub RaiseEvent_OnThemeChange()
            ' Colours first, then the event; the other way round, handlers would repaint with the
            ' old theme.
            Init()
            RaiseEvent OnThemeChange()
        End Sub

        Private Function IsDefaultColor(color As String) As Boolean
            ' Nothing or empty counts as default, so a message without a colour gets the theme's
            ' text colour.
            If String.IsNullOrEmpty(color) Then Return True
            ' Trimming and lower case make " #FFFFFF " and "WHITE" match; "#fff" is not in the
            ' list and stays unchanged.
            Dim c As String = color.Trim.ToLower
            ' #e6e6e6 is the dark theme's FORE_COLOR, so a colour written under the dark theme
            ' also counts as default.
            Return c = "black" OrElse c = "#000000" OrElse c = "#000" OrElse c = "white" OrElse c = "#ffffff" OrElse c = "#e6e6e6"
        End Function

        ''' <summary>A message colour of black (or the other theme's text colour) becomes the theme's text colour in the dark theme.</summary>
        Public Function ConvertTemplateForeColor(ByVal color As String) As String
            ' The light theme returns every colour as given, so "#000000" stays "#000000"; the
            ' dark theme turns it into FORE_COLOR.
            If IS_DARK_THEME AndAlso IsDefaultColor(color) Then Return Modcommon.FromColor(FORE_COLOR)
            Return color
        End Function

        ''' <summary>A default message colour (black or white) becomes the current theme's text colour.</summary>
        Public Function ConvertTemplateDefaultForeColor(ByVal color As String) As String
            ' Unlike ConvertTemplateForeColor, this applies in both themes: "white" becomes the
            ' light theme's #000000.
            If IsDefaultColor(color) Then Return Modcommon.FromColor(FORE_COLOR)
            Return color
        End Function

    End Module

End Namespace
