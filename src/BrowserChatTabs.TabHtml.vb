' Builds the HTML and CSS strings that a browser-hosted chat view uses for its tab strip, chat
' header icons, group user lists and the overlay gallery side panel, and handles file drags over a
' chat window. The CSS is a fixed set of rules with a few colours taken from the current template
' and one embedded tick image. The tab and header builders write markup into a StringBuilder,
' HTML-encode display names, and wire inline script handlers to functions by chat key. The
' user-status helpers return their images through ByRef arguments for the group user list. Every
' builder logs any exception through Common.Func.LogData and then returns Nothing instead of
' throwing.
Imports System.Xml.Linq
Imports System.Text
Imports OM
Imports OM.Templates
Imports OM.User
Partial Public Class BrowserChatTabs
    Implements IChatTabs

    ''' <summary>
    ''' Produces the overlay and gallery stylesheet as one string. Each xCSS.Add call appends a text
    ''' fragment, and vbLf separators keep one declaration per line. Template colours are read at
    ''' call time, so calling this again after a template change gives updated colours. If anything
    ''' throws, strCSS is never assigned and the function returns Nothing.
    ''' </summary>
    Public Function GetOverlayCSS() As String Implements IChatTabs.GetOverlayCSS
        Dim strCSS As String

        Try



            ' The tick image is converted once here and later placed inside the url('...') of the
            ' .checkgallery background, so the rule needs no separate image file.
            Dim tickgallery As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.tick_grey, "tickgallery.png")
            Dim selected_list_bgcolor As String = OM.Common.Modcommon.FromColor(Common.Template.TEMPLATE_COLORS(Common.Template.TEMPLATE_COLOR_INDEX, 2))

            Dim darrowgallery As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_g_new_down, "darrow.png")
            ' Fixed colour used as the panel background under the dark and custom themes, so those
            ' themes do not take it from the template.
            Dim opacityBorderColor As String = "#252526"

            ' Template background colour, used only as the solid end of the bottom shadow-cover
            ' gradient further down.
            Dim bgColor As String = OM.Common.Modcommon.FromColor(Common.Template.BACKGROUND_COLOR)
            ' Template separator colour, used for the left border of the gallery panel under the
            ' dark and custom themes.
            Dim lineColor As String = OM.Common.Modcommon.FromColor(Common.Template.LINE_SEP_COLOR)

            ' The XElement serves only as a text accumulator. Strings added one after another
            ' merge into its text content, and .Value at the end returns them joined in insertion
            ' order.
            Dim xCSS As XElement = New XElement("css")
            xCSS.Add(vbLf)
            xCSS.Add(".overlay {")
            xCSS.Add(vbLf)
            xCSS.Add("position: relative;")
            xCSS.Add(vbLf)
            xCSS.Add("width: auto;")
            xCSS.Add(vbLf)
            xCSS.Add("height: auto;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' The gallery panel is fixed to the right edge with width 0%, so it takes up no space
            ' until its width is changed. Its z-index of 9 keeps it above normal content.
            xCSS.Add(".gallery-info{")
            xCSS.Add(vbLf)
            xCSS.Add("height: 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("width: 0%;")
            xCSS.Add(vbLf)
            xCSS.Add("position: fixed;")
            xCSS.Add(vbLf)
            xCSS.Add("top: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("right: 0;   ")
            xCSS.Add(vbLf)
            xCSS.Add("/*z-index:2000;*/")
            xCSS.Add(vbLf)
            xCSS.Add("z-index:9;")
            xCSS.Add(vbLf)
            xCSS.Add("background-color: white;")
            xCSS.Add(vbLf)
            xCSS.Add("/* transition: 0.5s;*/")
            xCSS.Add(vbLf)
            xCSS.Add("margin-top: 120px;")
            xCSS.Add(vbLf)
            xCSS.Add("border-left: 1px solid #ddd;")
            xCSS.Add(vbLf)
            xCSS.Add("paddingLeft:0px;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' Theme override for the same panel. It repeats the layout, swaps the background and
            ' border colour, enables a 0.5s transition and sits 2px higher (118px instead of
            ' 120px).
            xCSS.Add(".dark-theme .gallery-info,.custom-theme .gallery-info{")
            xCSS.Add(vbLf)
            xCSS.Add("height: 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("width: 0%;")
            xCSS.Add(vbLf)
            xCSS.Add("position: fixed;")
            xCSS.Add(vbLf)
            xCSS.Add("top: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("right: 0;    ")
            xCSS.Add(vbLf)
            xCSS.Add("paddingLeft:0px;")
            xCSS.Add(vbLf)
            xCSS.Add("background:")
            xCSS.Add(opacityBorderColor)
            xCSS.Add(";")
            xCSS.Add(vbLf)
            xCSS.Add("transition: 0.5s;")
            xCSS.Add(vbLf)
            xCSS.Add("margin-top: 118px;")
            xCSS.Add(vbLf)
            xCSS.Add("border-left: 1px solid ")
            xCSS.Add(lineColor)
            xCSS.Add(";")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' Header text colour for the themed panel comes from the template's second header fore
            ' colour. The template background only appears inside a CSS comment, so it has no
            ' effect.
            xCSS.Add(".dark-theme .gallery-info .header-name,.custom-theme .gallery-info .header-name{")
            xCSS.Add(vbLf)
            xCSS.Add("font-weight: 600;")
            xCSS.Add(vbLf)
            xCSS.Add("font-size: 16px;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 30px;")
            xCSS.Add(vbLf)
            xCSS.Add("/*background:")
            xCSS.Add(selected_list_bgcolor)
            xCSS.Add(";*/")
            xCSS.Add(vbLf)
            xCSS.Add("color:")
            xCSS.Add(OM.Common.Modcommon.FromColor(Common.Template.HEADER_FORE_COLOR2))
            xCSS.Add(" ;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add("/*** Splitter Panel  ***/")
            xCSS.Add(vbLf)
            ' Horizontal splitter bar. The .column variant below turns it into a 5px vertical bar
            ' that floats left and uses a -5px margin so it overlaps the previous element instead
            ' of pushing it.
            xCSS.Add(".splitter{")
            xCSS.Add(vbLf)
            xCSS.Add("height:5px;")
            xCSS.Add(vbLf)
            xCSS.Add("min-height: 2px;")
            xCSS.Add(vbLf)
            xCSS.Add("width:100%;")
            xCSS.Add(vbLf)
            xCSS.Add("cursor: row-resize;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".splitter.column {")
            xCSS.Add(vbLf)
            xCSS.Add("width: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("cursor: col-resize;")
            xCSS.Add(vbLf)
            xCSS.Add("min-width: 2px;")
            xCSS.Add(vbLf)
            xCSS.Add("float:left;")
            xCSS.Add(vbLf)
            xCSS.Add("margin-left:-5px;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add("/*** End Splitter Panel  ***/")
            xCSS.Add(vbLf)
            xCSS.Add(".gallery-info .header-name {")
            xCSS.Add(vbLf)
            xCSS.Add("font-weight: 600;")
            xCSS.Add(vbLf)
            xCSS.Add("font-size: 16px;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 30px;")
            xCSS.Add(vbLf)
            xCSS.Add("cursor: pointer;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' The first display:none is overridden by the later display:inline-block in the same
            ' rule, so the dropdown wrapper is shown inline.
            xCSS.Add(".gallery-info .mdropdown {")
            xCSS.Add(vbLf)
            xCSS.Add("display: none;")
            xCSS.Add(vbLf)
            xCSS.Add("  position: relative;")
            xCSS.Add(vbLf)
            xCSS.Add("  display: inline-block;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' Dropdown menu body starts hidden. z-index 1100 lifts it above the panel's own
            ' z-index of 9.
            xCSS.Add(".gallery-info .mdropdown-content {")
            xCSS.Add(vbLf)
            xCSS.Add(" display: none;")
            xCSS.Add(vbLf)
            xCSS.Add("  position: absolute;")
            xCSS.Add(vbLf)
            xCSS.Add("  background-color: #ffffff;")
            xCSS.Add(vbLf)
            xCSS.Add("margin-top:20px;")
            xCSS.Add(vbLf)
            xCSS.Add("border: 1px solid #ddd;")
            xCSS.Add(vbLf)
            xCSS.Add("z-index: 1100;")
            xCSS.Add(vbLf)
            xCSS.Add("border-radius: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("box-shadow: 0px 5px 10px rgba(0,0,0,0.2);")
            xCSS.Add(vbLf)
            xCSS.Add("  }")
            xCSS.Add(vbLf)
            xCSS.Add(vbLf)
            xCSS.Add(".gallery-info .mdropdown-content a {")
            xCSS.Add(vbLf)
            xCSS.Add("height:25px;")
            xCSS.Add(vbLf)
            xCSS.Add("width:100px;")
            xCSS.Add(vbLf)
            xCSS.Add("  color: black;")
            xCSS.Add(vbLf)
            xCSS.Add("font-size: 12px;")
            xCSS.Add(vbLf)
            xCSS.Add("  padding-top:6px;")
            xCSS.Add(vbLf)
            xCSS.Add("padding-left:20px;")
            xCSS.Add(vbLf)
            xCSS.Add("  text-decoration: none;")
            xCSS.Add(vbLf)
            xCSS.Add("  display: block;")
            xCSS.Add(vbLf)
            xCSS.Add(" cursor:pointer;")
            xCSS.Add(vbLf)
            xCSS.Add("border-radius: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(vbLf)
            xCSS.Add(".gallery-info .arrowgallery {")
            xCSS.Add(vbLf)
            xCSS.Add("cursor:pointer;")
            xCSS.Add(vbLf)
            xCSS.Add("vertical-align: middle;")
            xCSS.Add(vbLf)
            xCSS.Add("padding-left:4px;")
            xCSS.Add(vbLf)
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".checkgallery {")
            xCSS.Add(vbLf)
            xCSS.Add("display: inline;")
            xCSS.Add(vbLf)
            xCSS.Add("background: url('")
            xCSS.Add(tickgallery)
            xCSS.Add("');")
            xCSS.Add(vbLf)
            xCSS.Add("background-repeat: no-repeat;")
            xCSS.Add(vbLf)
            xCSS.Add("background-position: 5px 7px; ")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".gallery-info .small_file img{")
            xCSS.Add(vbLf)
            xCSS.Add("width: 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("object-fit: contain;")
            xCSS.Add(vbLf)
            xCSS.Add("cursor:pointer;            ")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".gallery-info .mdropdown-content a:hover {")
            xCSS.Add(vbLf)
            xCSS.Add(" background-color: #f1f1f1;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' The list height is the full height minus 140px, which leaves room for the panel
            ' header. overflow-y:auto scrolls long lists vertically while horizontal overflow is
            ' clipped.
            xCSS.Add(".gallery-list{")
            xCSS.Add(vbLf)
            xCSS.Add("      height: calc(100% - 140px);")
            xCSS.Add(vbLf)
            xCSS.Add("       overflow-x: hidden;")
            xCSS.Add(vbLf)
            xCSS.Add("    overflow-y:auto; ")
            xCSS.Add(vbLf)
            xCSS.Add("      padding-right:10px;")
            xCSS.Add(vbLf)
            xCSS.Add("padding-left:10px;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(" .gallery-info   ul {")
            xCSS.Add(vbLf)
            xCSS.Add("  list-style-type: none;")
            xCSS.Add(vbLf)
            xCSS.Add("  padding: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("  margin: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(vbLf)
            ' The -1px top margin overlaps each item with the one above, so adjacent borders do
            ' not double.
            xCSS.Add(".gallery-info ul li {")
            xCSS.Add(vbLf)
            xCSS.Add("   margin-top: -1px; /* Prevent double borders */")
            xCSS.Add(vbLf)
            xCSS.Add("    padding: 12px;")
            xCSS.Add(vbLf)
            xCSS.Add("  text-decoration: none;")
            xCSS.Add(vbLf)
            xCSS.Add("  font-size: 18px;")
            xCSS.Add(vbLf)
            xCSS.Add("  color: black;")
            xCSS.Add(vbLf)
            xCSS.Add("  display: block;")
            xCSS.Add(vbLf)
            xCSS.Add("  position: relative;")
            xCSS.Add(vbLf)
            xCSS.Add("  /* border-bottom: 1px solid #ddd;*/")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' Close glyph colour follows the template chat-tab fore colour. top:50% with
            ' translate(0,-50%) centres it vertically against the right edge of its positioned
            ' parent.
            xCSS.Add(".closee {")
            xCSS.Add(vbLf)
            xCSS.Add("color: ")
            xCSS.Add(OM.Common.Modcommon.FromColor(Common.Template.CHAT_TAB_FORE_COLOR))
            xCSS.Add(";")
            xCSS.Add(vbLf)
            xCSS.Add("  cursor: pointer;")
            xCSS.Add(vbLf)
            xCSS.Add("  position: absolute;")
            xCSS.Add(vbLf)
            xCSS.Add("  top: 50%;")
            xCSS.Add(vbLf)
            xCSS.Add("  right: 0%;")
            xCSS.Add(vbLf)
            xCSS.Add("  padding: 12px 16px;")
            xCSS.Add(vbLf)
            xCSS.Add("  transform: translate(0%, -50%);")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(vbLf)
            ' The shadow layer is fixed 117px from the top and spans the width.
            ' pointer-events:none lets clicks pass through the shadows to the content beneath.
            xCSS.Add(".shadowContainer {")
            xCSS.Add(vbLf)
            xCSS.Add("position: fixed;")
            xCSS.Add(vbLf)
            xCSS.Add("top:117px;")
            xCSS.Add(vbLf)
            xCSS.Add("left: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("width: 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("/*height: 100%;*/")
            xCSS.Add(vbLf)
            xCSS.Add("pointer-events: none;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".shadow {")
            xCSS.Add(vbLf)
            xCSS.Add("position: absolute;")
            xCSS.Add(vbLf)
            xCSS.Add("z-index: 1;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' Top shadow: a radial gradient fading from 30% black to transparent, drawn in a 3px
            ' strip across the full width.
            xCSS.Add(".radialShadowTop {")
            xCSS.Add(vbLf)
            xCSS.Add("top: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("left: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("Background: radial-gradient(farthest-side at 50% 0%, rgba(0, 0, 0, .3), rgba(0, 0, 0, 0)) 100% 0;")
            xCSS.Add(vbLf)
            xCSS.Add("background-repeat: no-repeat;")
            xCSS.Add(vbLf)
            xCSS.Add("background-size: 100% 3px;")
            xCSS.Add(vbLf)
            xCSS.Add("width: inherit;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' The bottom shadow uses the same gradient anchored at the bottom but starts hidden
            ' with display:none.
            xCSS.Add(".radialShadowBottom {")
            xCSS.Add(vbLf)
            xCSS.Add("bottom: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("left: 0;")
            xCSS.Add(vbLf)
            xCSS.Add("Background: radial-gradient(farthest-side at 50% 100%, rgba(0, 0, 0, .3), rgba(0, 0, 0, 0)) 0 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("background-repeat: no-repeat;")
            xCSS.Add(vbLf)
            xCSS.Add("background-size: 100% 3px;")
            xCSS.Add(vbLf)
            xCSS.Add("width: inherit;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("display:none;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".shadowCoverTop {")
            xCSS.Add(vbLf)
            xCSS.Add("float: top;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("width: 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("/*background: linear-gradient(")
            xCSS.Add(bgColor)
            xCSS.Add(" 30%, rgba(255, 255, 255, 0)) 100% 0;*/")
            xCSS.Add(vbLf)
            xCSS.Add("background-size: 100% 12px;")
            xCSS.Add(vbLf)
            xCSS.Add("background-repeat: no-repeat;")
            xCSS.Add(vbLf)
            xCSS.Add("position: relative;")
            xCSS.Add(vbLf)
            xCSS.Add("z-index: 2;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            xCSS.Add(".shadowCoverBottom {")
            xCSS.Add(vbLf)
            xCSS.Add("float: bottom;")
            xCSS.Add(vbLf)
            xCSS.Add("height: 5px;")
            xCSS.Add(vbLf)
            xCSS.Add("width: 100%;")
            xCSS.Add(vbLf)
            ' Bottom cover gradient runs from transparent white to the template background at 70%.
            ' Like the bottom shadow, it starts hidden.
            xCSS.Add("background: linear-gradient(rgba(255, 255, 255, 0), ")
            xCSS.Add(bgColor)
            xCSS.Add(" 70%) 0 100%;")
            xCSS.Add(vbLf)
            xCSS.Add("background-size: 100% 12px;")
            xCSS.Add(vbLf)
            xCSS.Add("background-repeat: no-repeat;")
            xCSS.Add(vbLf)
            xCSS.Add("position: relative;")
            xCSS.Add(vbLf)
            xCSS.Add("z-index: 2;")
            xCSS.Add(vbLf)
            xCSS.Add("display:none;")
            xCSS.Add(vbLf)
            xCSS.Add("}")
            xCSS.Add(vbLf)
            ' When an ancestor has .panel-body-move, the shadow layer moves up from 117px to 59px.
            xCSS.Add(".panel-body-move .shadowContainer {")
            xCSS.Add(vbLf)
            xCSS.Add("top: 59px;")
            xCSS.Add(vbLf)
            xCSS.Add("}")

            xCSS.Add(vbLf)
            xCSS.Add("             ")
            ' Value returns the concatenated text of all fragments above, including the LF
            ' separators and the trailing spaces just added.
            strCSS = xCSS.Value
        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try
        Return strCSS
    End Function

#Region "Get Chat Tab"
    ''' <summary>
    ''' Builds tab markup for a one-to-one chat. The anchor's click and drag events call script
    ''' functions keyed by u.Key, then come the photo with a status badge, the HTML-encoded name, an
    ''' empty badge slot and a separate close span. Returns the string, or Nothing after a logged
    ''' exception.
    ''' </summary>
    Public Function GetChatTab(u As OM.User.LUser)
        Dim sbData As New StringBuilder
        Try


            ' The same status class is used twice: on the badge span and on the name heading, so
            ' both can be styled by the user's status.
            Dim strStatusHtmlClass As String = BrowserHelper.GetUserStatusHtmlClass(u, False)
            sbData.AppendFormat("<a class='mnuarrow' onclick='javascript:selectchattab(""{0}"")' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", u.Key)
            sbData.Append("<div class='tab-user-photo'>")
            sbData.Append("<div class='pull-left'>")
            ' The span id profile_<key> gives the photo container a per-chat id in the page.
            sbData.AppendFormat("<span id='profile_{0}' class='imgShade'>", u.Key)
            sbData.Append(HtmlHelper.GetUserImage(u, "pull-left my-user-photo", "draggable='false'", ""))
            sbData.Append("</span>")
            sbData.AppendFormat("<span class='user-status pull-right header-status-icon {0}'></span>", strStatusHtmlClass)
            sbData.Append("</div>")
            sbData.Append("</div>")
            sbData.AppendFormat("<h6 class='user-name {1}'>{0}</h6>", System.Net.WebUtility.HtmlEncode(u.Name), strStatusHtmlClass)
            ' The badge number div is emitted empty; its content is not set by this method.
            sbData.Append("<div class='tab-badge'><div class='tab-badge-num'></div></div>")
            sbData.Append("</a>")
            ' The close span sits outside the anchor, so clicking it does not also trigger
            ' selectchattab. It passes 1 as the second argument to closechattab.
            sbData.AppendFormat("<span class='close' onclick='javascript:closechattab(""{0}"",1)'>&times</span>", u.Key)

            Return sbData.ToString()
        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try


        Return Nothing

    End Function

    ''' <summary>
    ''' Tab markup for a non-user chat, with the same anchor, badge and close layout as the user
    ''' overload. The photo is chosen by chat kind, checked in order: chat room, then plugin group
    ''' chat, then any other group. No status badge or status class is emitted.
    ''' </summary>
    Public Function GetChatTab(ByVal xArg As ExtendsChatArgs)

        Dim sbData As New StringBuilder


        Try


            Dim strBgClass As String = String.Empty
            With sbData
                .AppendFormat("<a class='mnuarrow' onclick='javascript:selectchattab(""{0}"")' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", xArg.Key)
                ' strBgClass is empty at this point, so the tab photo div is written with an empty
                ' style attribute.
                .AppendFormat("<div class='tab-user-photo' style='{0}'>", strBgClass)
                .Append("<div class='pull-left'>")
                .AppendFormat("<span id='profile_{0}' class='grpimgShade imgShade'>", xArg.Key)

                'adding photos to the tab's for chat rooms,plugin groups,group chat

                If xArg.IsChatRoom Then
                    ' The room photo name comes from the database by key. It is used only when
                    ' RoomProfileHelper.ProfileExists accepts it, and it is then combined with the
                    ' small chat-room photo folder. Otherwise the built-in hash icon is shown.
                    Dim RoomImg As String = OMDB.GetChatRoomPhoto(xArg.Key)
                    If RoomProfileHelper.ProfileExists(RoomImg) Then
                        .Append(HtmlHelper.GetChatRoomImage(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, RoomImg), "pull-left my-user-photo", "draggable='false'", ""))
                    Else
                        .Append(HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", "", "pull-left my-user-photo", "draggable='false'"))
                    End If
                ElseIf xArg.IsPluginGroupChat Then
                    Dim groupPluginPhoto As String
                    groupPluginPhoto = ""
                    ' With a plugin name such as abc, the candidate becomes TEMP_PATH\abc.png.
                    ' With no name the path stays empty, and File.Exists returns False for an
                    ' empty path, so the fallback applies.
                    If Not String.IsNullOrEmpty(xArg.PluginName) Then
                        groupPluginPhoto = IO.Path.Combine(Common.Modcommon.TEMP_PATH, String.Format("{0}.png", xArg.PluginName))
                    End If

                    If (IO.File.Exists(groupPluginPhoto)) Then
                        ' The plugin image is taken from the file on disk; the two trailing zeros
                        ' are passed straight through to the helper.
                        .Append(HtmlHelper.EmbedImageToHtmlImage(groupPluginPhoto, "", "pull-left my-user-photo", "draggable='false'", 0, 0))
                    Else
                        .Append(HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", "pull-left my-user-photo", "draggable='false'"))
                    End If
                Else
                    ' Ordinary group chats and any other case not matched above use the same group
                    ' icon as the plugin fallback.
                    .Append(HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", "pull-left my-user-photo", "draggable='false'"))
                End If

                .Append("</span>")
                .Append("</div>")
                .Append("</div>")

                ' Only the name is HTML-encoded. Unlike the user overload, the heading carries no
                ' status class.
                .AppendFormat("<h6 class='user-name'>{0}</h6>", System.Net.WebUtility.HtmlEncode(xArg.Name))
                .Append("<div class='tab-badge'><div class='tab-badge-num'></div></div>")
                .Append("</a>")
                .AppendFormat("<span class='close' onclick='javascript:closechattab(""{0}"", 1)'>&times</span>", xArg.Key)

            End With

            Return sbData.ToString()
        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try


        Return Nothing

    End Function

    ''' <summary>
    ''' Wraps the header icon list in a div with id cti_&lt;key&gt;, giving each chat's icon area
    ''' its own id. If the inner builder fails and returns Nothing, StringBuilder.Append adds
    ''' nothing and an empty wrapper is returned.
    ''' </summary>
    Private Function GetChatTopIcons(xArg As ExtendsChatArgs) As String
        Dim sbData As New StringBuilder
        Try

            sbData.AppendFormat("<div id='cti_{0}' class='chat-top-icons'>", xArg.Key)
            sbData.Append(GetChatTopInnerHTML(xArg))
            sbData.Append("</div>")

            Return sbData.ToString()
        Catch ex As Exception
            Call Common.Func.LogData(ex)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the header icon list for one chat. Which items appear depends on the IsGroupChat,
    ''' IsChatRoom and IsPluginGroupChat flags and on whether the task plugin is enabled. Most items
    ''' swap between a normal and a _b hover image through mouseover/mouseout handlers, then call
    ''' host methods through window.external with the chat key. Example: a plain user chat (all
    ''' three flags false) with tasks enabled gets history, add-task with "U", and a more menu
    ''' holding ack and gallery. A chat room that is not a group chat gets history, add-user,
    ''' add-task with "C", and a more menu holding gallery and notification.
    ''' </summary>
    Private Function GetChatTopInnerHTML(xArg As ExtendsChatArgs) As String
        Dim sbData As New StringBuilder

        Try

            ' Both captions are translated once here. togglenotification receives both so it can
            ' switch the label, and the On caption is also the initial text of the notify-label
            ' div at the end.
            Dim notificationcaption As String = Common.Modcommon.ChangeLanguageForText("Notification On")
            Dim notificationcaptionoff As String = Common.Modcommon.ChangeLanguageForText("Notification Off")

            ' Each icon is converted to a source path in a normal and a hover variant. Hover paths
            ' go to onmouseover and normal paths to onmouseout, so the icon returns to its resting
            ' image when the pointer leaves.
            Dim history_14 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.history_14_3, "history_14_3.png")
            Dim history_14_20 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.history_14_3_b, "history_14_3_b.png")
            Dim task_32_2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.task_n2, "task_n2.png")
            Dim task_32_2_22 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.task_n2_b, "task_n2_b.png")
            Dim moreicons As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dot_v, "dot_v.png")
            Dim moreiconshover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dot_v_b, "dot_v_b.png")
            Dim galleryicon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.gallery3, "gallery3.png")
            Dim galleryiconhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.gallery3_b, "gallery3_b.png")
            Dim notificationon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyon2, "Notifyon2.png")
            Dim notificationonhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyon2_b, "Notifyon2_b.png")
            Dim notificationoff As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyoff2, "Notifyoff2.png")
            Dim notificationoffhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Notifyoff2_b, "Notifyoff2_b.png")

            Dim adduser As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_user1, "add_user13.png")
            Dim adduserhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_user1_b, "add_user13_b.png")

            Dim editicon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_16, "edit_16.png")
            Dim editiconhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_16_b, "edit_16_b.png")
            Dim ackicon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ack_icon_orange, "ack_icon16.png")
            Dim ackiconhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ack_icon_b, "ack_icon_16_b.png")
            Dim exiticon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.exit3, "exit3.png")
            Dim exiticonhover As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.exit3_b, "exit3_b.png")


            With sbData
                .Append("<ul>")

                ' History is offered to any chat that is not a group chat, plus plugin group
                ' chats, which count as group chats but are let through explicitly.
                If Not (xArg.IsGroupChat) OrElse xArg.IsPluginGroupChat Then
                    .AppendFormat("<li class='chat-history' onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");'  onclick='javascript:window.external.OpenChatHistoryMenu(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.history_14_3, "history_14_3.png", Common.Modcommon.ChangeLanguageForText("Load History..."), "chat-history", ""), xArg.Key, history_14_20, history_14)
                End If



                ' Add-user applies to group chats and chat rooms but excludes plugin group chats.
                If (xArg.IsGroupChat OrElse xArg.IsChatRoom) AndAlso Not xArg.IsPluginGroupChat Then
                    .AppendFormat("<li class='chat-add-user'  onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript:window.external.ShowAddUserMenu(""{1}"")'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.add_user1, "add_user1.png", "", "", ""), xArg.Key, adduserhover, adduser)
                End If
                ' This condition admits non-group chats and chat rooms. The task item then also
                ' needs the task plugin, and passes "C" for a chat room or "U" otherwise so the
                ' host knows the target kind.
                If Not (xArg.IsGroupChat) OrElse xArg.IsChatRoom Then

                    'Add task is shown on the user & chatroom tabs only when the task plugin is enabled
                    If PluginServices.IsTaskPluginEnabled Then

                        .AppendFormat("<li class='add-task' onmouseover='javascript:mouseoveroutimage(this,""{3}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{4}"");' onclick='javascript:window.external.AddTask(""{1}"", ""{2}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.task_n2, "task_n2.png", "Task", "", ""), xArg.Key, IIf(xArg.IsChatRoom, "C", "U"), task_32_2_22, task_32_2)

                    End If

                End If

                If xArg.IsPluginGroupChat Then
                    ' EditPlugin receives the plugin name and the chat key, and the key appears
                    ' twice because the format uses both {2} and {5}. Argument {3} is the hover
                    ' image and {4} the normal one.
                    .AppendFormat("<li class='edit-plugin' onmouseover='javascript:mouseoveroutimage(this,""{3}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{4}"");' onclick='javascript:window.external.EditPlugin(""{1}"", ""{2}"", ""{5}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.edit_16, "edit_16.png", "", "", ""), xArg.PluginName, xArg.Key, editiconhover, editicon, xArg.Key)
                End If


                ' The more-icons item is left open on purpose and closed only after the popover is
                ' written, so the popover sits inside this li. Its handlers are built by
                ' concatenation rather than format slots. togglecontextmenu gets the key, the id
                ' topicons_<key> and the value "18".
                .AppendFormat("<li class='topmoreicons'   >{0}", HtmlHelper.EmbedImageToHtmlImage(My.Resources.dot_v, "dot_v.png", "", "topicons", "onclick='javascript:togglecontextmenu(""" & xArg.Key & """, ""topicons_" & xArg.Key & """, ""18"");' onmouseover='javascript:mouseoveroutdotimage(this,""" & moreiconshover & """);' onmouseout ='javascript:mouseoveroutdotimage(this,""" & moreicons & """);'"))
                ' The popover starts hidden. Its id au_topicons_<key> ties it to this chat's
                ' more-icons item.
                .AppendFormat("<div class='popover au_topicons' id='au_topicons_{0}' style='display: none;'>", xArg.Key)
                .Append("<div class='popover-content'>")
                .Append("<ul class='ack-list'>")

                ' The acknowledgement item is shown for every chat except chat rooms.
                If Not xArg.IsChatRoom Then
                    .AppendFormat("<li class='chat-ack'   onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript:window.external.FocusAckMessage(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.ack_icon_orange, "ack_icon_orange.png", "", "", ""), xArg.Key, ackiconhover, ackicon)
                End If
                ' Gallery is the only item that is added unconditionally to the popover.
                .AppendFormat("<li class='chat-gallery' onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript:window.external.OpenChatGalleryMenu(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.gallery3, "gallery3.png", Common.Modcommon.ChangeLanguageForText("Filter..."), "chat-gallery", ""), xArg.Key, galleryiconhover, galleryicon)

                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    ' The notification toggle exists only for group chats and chat rooms and
                    ' starts with the On icon. Its hover handler gets both the on and off hover
                    ' images and its mouseout handler both normal images, so the script can pick
                    ' the pair that matches the current state.
                    .AppendFormat("<li class='chat-notification'  onmouseover='javascript:mouseovernotificationimage(this,""{4}"",""{5}"");'  onmouseout ='javascript:mouseovernotificationimage(this,""{6}"",""{7}"");'  onclick='javascript: togglenotification(""{1}"", ""{2}"",""{3}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.Notifyon2, "Notifyon2.png", "", "", ""), xArg.Key, notificationcaption, notificationcaptionoff, notificationonhover, notificationoffhover, notificationon, notificationoff)

                    ' Exit is limited to ordinary group chats: it needs IsGroupChat and excludes
                    ' plugin group chats, even though this block also admits chat rooms.
                    If xArg.IsGroupChat AndAlso Not xArg.IsPluginGroupChat Then
                        .AppendFormat("<li class='chat-exit' onmouseover='javascript:mouseoveroutimage(this,""{2}"");'  onmouseout ='javascript:mouseoveroutimage(this,""{3}"");' onclick='javascript: exitgroupchat(""{1}"");'>{0}</li>", HtmlHelper.EmbedImageToHtmlImage(My.Resources.exit3, "exit3.png", "", "", ""), xArg.Key, exiticonhover, exiticon)
                    End If
                End If
                ' Closes, in order, the ack-list, popover-content, popover, the open more-icons li
                ' and the outer list.
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                .Append("</li>")
                .Append("</ul>")
                .Append("<div class='notify-label'>" & notificationcaption & "</div>")
            End With

            Return sbData.ToString()
        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' GroupUserLi get group users ui in chat advanced UI
    ''' </summary>
    ''' <param name="ckey"></param>
    ''' <param name="U"></param>
    ''' <param name="name"></param>
    ''' <param name="vHtml"></param>
    ''' <param name="hHtml"></param>
    ''' <param name="isNeedLI"></param>
    ''' <param name="wantVUsers"></param>
    ''' <remarks></remarks>
    Private Sub GetGroupUserLi(ckey As String, ByVal U As LUser, ByVal name As String, ByRef vHtml As String, ByRef hHtml As String, Optional isNeedLI As Boolean = True, Optional wantVUsers As Boolean = True)
        Dim sbData As New StringBuilder
        Dim vImg As String
        Dim hImg As String

        'Chat window header - user list item user icon - images and text use the new list item style.
        Call GetGroupUserStatusImageHtml(U, vImg, hImg)

        If wantVUsers Then
            With sbData
                'v tab html
                If isNeedLI Then .Append("<li class='list'>")
                .Append(vImg)
                .AppendFormat("<span class='dname'>{0}</span>", System.Net.WebUtility.HtmlEncode(name))   'Updated the users list label style in header - chat windows view - user list item - removed the hyperlink from user name.
                If isNeedLI Then .Append("</li>")

            End With
            ' The builder is cleared after each variant so the h markup does not carry over the v
            ' markup.
            vHtml = sbData.ToString()
            sbData.Clear()
        End If

        With sbData
            If isNeedLI Then .Append("<li>")
            .Append(hImg)
            .AppendFormat("<span class='dname'>{0}</span>", System.Net.WebUtility.HtmlEncode(name))  'Updated the users list label style in header - chat windows view - user list item - removed the hyperlink from user name.
            If isNeedLI Then .Append("</li>")
        End With
        hHtml = sbData.ToString()
        sbData.Clear()

    End Sub

    ''' <summary>
    ''' Maps a user's status to a pair of img tags and returns them through vImg and hImg; the
    ''' function's own return value is unused. A Nothing user is shown as available. Mobile users
    ''' get the online or offline mobile images depending on DISPLAY_MOBILE_STATUS_ONLINE. Every
    ''' status not listed, such as any non-available, non-offline, non-mobile value, falls to the
    ''' idle images.
    ''' </summary>
    Private Function GetGroupUserStatusImageHtml(ByVal U As LUser, ByRef vImg As String, ByRef hImg As String)
        Try

            If U Is Nothing Then
                vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.online, "s_online.png", "", "", "")
                hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.user_online_new, "user_online_new.png", "", "", "")
                ' Exit Function skips the Select so a Nothing user never reaches U.UserStatus.
                Exit Function
            End If

            Select Case U.UserStatus

                Case UserStatus.Available
                    vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.online, "s_online.png", "", "", "")
                    hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.user_online_new, "user_online_new.png", "", "", "")
                Case UserStatus.Offline
                    vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.offline, "s_offline.png", "", "", "")
                    hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.useroffline1, "useroffline1.png", "", "", "")
                Case UserStatus.Mobile
                    If DISPLAY_MOBILE_STATUS_ONLINE Then
                        vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_online_7, "mobile_online_7.png", "", "", "")
                        hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_online_5, "mobile_online_5.png", "", "", "")
                    Else
                        vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_offline_7, "mobile_offline_7.png", "", "", "")
                        hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.mobile_offline_5, "mobile_offline_5.png", "", "", "")
                    End If
                Case Else
                    vImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.idlechat, "s_idle.png", "", "", "")
                    hImg = HtmlHelper.EmbedImageToHtmlImage(My.Resources.useridle4, "useridle4.png", "", "", "")


            End Select

        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Same status-to-image mapping as GetGroupUserStatusImageHtml, but returns source paths from
    ''' EmbedImageToSourcePath instead of img tags. That suits callers that set an image src or CSS
    ''' url themselves. The two methods must be kept in step when a status or image changes.
    ''' </summary>
    Private Function GetGroupUserStatusImagePath(ByVal U As LUser, ByRef vImg As String, ByRef hImg As String)
        Try

            If U Is Nothing Then
                vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.online, "s_online.png")
                hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.user_online_new, "user_online_new.png")
                Exit Function
            End If

            Select Case U.UserStatus

                Case UserStatus.Available

                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.online, "s_online.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.user_online_new, "user_online_new.png")
                Case UserStatus.Offline
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.offline, "s_offline.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.useroffline1, "useroffline1.png")
                Case UserStatus.Mobile
                    If DISPLAY_MOBILE_STATUS_ONLINE Then
                        vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_online_7, "mobile_online_7.png")
                        hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_online_5, "mobile_online_5.png")
                    Else
                        vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline_7, "mobile_offline_7.png")
                        hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline_5, "mobile_offline_5.png")
                    End If

                Case Else
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.idlechat, "s_idle.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.useridle4, "useridle4.png")

            End Select

        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Runs while something is dragged over a chat tab and does nothing in popup view. For the
    ''' active chat window of chatkey, it acts only while the receive panel is disabled. Dropped
    ''' file names are stored on the window, replacing any earlier ones, and the panel is re-enabled
    ''' only when the pointer is vertically inside a band of the panel. Errors are logged, not
    ''' raised.
    ''' </summary>
    Public Sub EnableDragOver(chatkey As String, e As System.Windows.Forms.DragEventArgs) Implements IChatTabs.EnableDragOver
        Try

            If WINDOW_VIEW = WindowViewType.Popup Then Exit Sub
            Dim cm As ChatMaster = GetActiveChatWindow(chatkey)
            If cm IsNot Nothing Then
                ' The screen cursor is converted to coordinates relative to the receive panel, so
                ' the vertical test below is measured from the panel's own top.
                Dim p As System.Drawing.Point = cm.pnlReceive.PointToClient(Cursor.Position)
                If cm.pnlReceive.Enabled = False Then
                    If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                        ' Clearing before assigning keeps files from an earlier drag from mixing
                        ' with the current drop list.
                        cm.ClearDroppingFiles()
                        cm.dropFiles = e.Data.GetData(DataFormats.FileDrop)
                    End If


                    ' The bounds are exclusive: a pointer at Y 20 re-enables the panel, while Y 5
                    ' or Y 53 leaves it disabled until a later drag event lands inside.
                    If p.Y > 5 AndAlso p.Y < 53 Then
                        If Not FILECHAT_KEY.Equals("") Then
                            If FILEDRAG_PATH.Equals("") Then
                                ' When a file chat key is set but no drag path is yet, the calling
                                ' thread pauses for 100 ms before re-enabling. The thread is
                                ' blocked for that time on every such event.
                                System.Threading.Thread.Sleep(100)
                            End If
                        End If
                        cm.pnlReceive.Enabled = True
                    End If

                End If
            End If
        Catch ex As Exception
            Call Common.Func.LogData(ex)
        End Try
    End Sub

End Class
