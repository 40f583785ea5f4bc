Imports System.Drawing.Imaging

Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports OM.Common
Imports GardeVel.Common.ChatCommands
Imports GardeVel.Common.Communication
Imports GardeVel.Common.Helper
Imports GardeVel.GARDEVEL
Imports GardeVel.GARDEVEL.CHATBOX
Imports GardeVel.GARDEVEL.CHATBOX.Common
Imports GardeVel.GARDEVEL.CHATBOX.CommonConstants
Imports GardeVel.GARDEVEL.Common.API.constants
Imports GardeVel.GARDEVEL.Common.Helper
Imports GardeVel.OR3.Helper
Imports GardeVel.SICKROOMS.Common
Imports GardeVel.SICKROOMS.Common.Constants
Imports System.Windows.Forms

Imports System.Drawing


Imports GardeVel.GARDEVEL.CHATBOX.AgentListView
Imports GardeVel.GARDEVEL.Common.CHATBOX.DataEntities
Imports GardeVel.GARDEVEL.CHATBOX.Common.CommonConstants.GROUP_NAMES

Partial Public Class BrowserChatTabs
    Implements IChatTabs


#Region " Search Tab Code "

    ''' <summary>
    ''' Builds the whole tab style sheet on every call. Twenty resource images go through
    ''' EmbedImageToSourcePath each time: one notification, two mobile and seventeen network icons.
    ''' Nothing in this method keeps the result between calls.
    ''' </summary>
    Public Function GetChatTabsCSS() As String Implements IChatTabs.GetChatTabsCSS

        ' Used only by .new-message. That rule stays display:none until something shows it, and it
        ' centres the image without repeat in a 22px circle.
        Dim message_notification_icon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.message_notification, "message_notification.gif")
        ' BackgroundColor, DateHeaderColor and RightHeaderColor come directly from Template
        ' fields, while the two tab header colours go through the TEMPLATE_COLORS lookup. Template
        ' is read when the method runs, so a colour change made before a call shows up in that
        ' call's result, and there is no cached copy to clear. FromColor alone decides the text
        ' format of each colour string.
        Dim BackgroundColor As String = FromColor(Template.BACKGROUND_COLOR)
        ' If reading Template or calling FromColor throws, the exception leaves GetChatTabsCSS
        ' before the XML literal is built. The caller then gets the exception, never a partial
        ' style sheet. The same holds for every EmbedImageToSourcePath call further down.
        Dim DateHeaderColor As String = FromColor(Template.DATE_HEADER_COLOR)
        ' TEMPLATE_COLORS takes two arguments. The first is the current TEMPLATE_COLOR_INDEX and
        ' the second picks a slot: 0 here and 2 for the border on the next line. For example, with
        ' TEMPLATE_COLOR_INDEX at 3 this line reads TEMPLATE_COLORS(3, 0) and the border line
        ' reads TEMPLATE_COLORS(3, 2), so both colours always come from the same index value.
        Dim TabHeaderBackgroundColor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 0))
        ' This method reads only slots 0 and 2 of the selected entry and never slot 1. Changing
        ' which colour set is active means changing TEMPLATE_COLOR_INDEX. This line and the one
        ' above pick it up together without any other edit here.
        Dim TabHeaderBorderColor As String = FromColor(Template.TEMPLATE_COLORS(Template.TEMPLATE_COLOR_INDEX, 2))
        ' All five colour strings are computed before any image is embedded. A failure in these
        ' reads therefore stops the method before any of the twenty EmbedImageToSourcePath calls
        ' run.
        Dim RightHeaderColor As String = FromColor(Template.RIGHT_HEADER_COLOR)


        'Dynamic images
        Dim mobile_online_img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile2, "mobile2.png")
        ' Feeds span.useroffline-m-icon, while mobile2 above feeds span.useronline-m-icon. Both
        ' spans are forced to 10px square.
        Dim mobile_idle_img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline2, "mobile_offline2.png")

        ' network1_16 through network17_16 map one to one onto .network-1 through .network-17. A
        ' new network image needs both a variable here and a matching class in the literal.
        ' .network-icon sizes all of them to 16px.
        Dim network1_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network1_16, "network1_16.png")
        ' Its name argument is network2_16_2.png, not network2_16.png. It is the only one of the
        ' twenty embedded images whose name argument differs from its resource name. The resource
        ' itself is still My.Resources.network2_16, and its result lands in the .network-2 rule.
        Dim network2_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network2_16, "network2_16_2.png")
        ' The .network-N rules use the background shorthand, which sets the image and resets
        ' background-repeat to repeat and background-position to the top left corner. An image
        ' smaller than the 16px box that .network-icon forces would therefore tile instead of
        ' showing once.
        Dim network3_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network3_16, "network3_16.png")
        ' .network-icon marks width, height and margin-top as !important. A later .network-N rule
        ' or the appended CSS cannot resize an icon without !important and equal or higher
        ' specificity. Each icon takes 16px plus a 4px right margin, so a row of three icons spans
        ' 60px.
        Dim network4_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network4_16, "network4_16.png")
        ' The value is written into the literal as url('...'), between single quotes. The embedded
        ' string must therefore contain no single quote, or the CSS url token would end early. The
        ' notification icon's rule uses double quotes instead, so it has the matching rule for
        ' double quotes.
        Dim network5_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network5_16, "network5_16.png")
        ' Embedded expression results become XML text nodes, and .Value returns that text
        ' unescaped. Characters such as &, < or > in the source string reach the CSS as they are,
        ' not as &amp; or &lt;. The CDATA wrapping plays no part in that, because each expression
        ' sits outside the CDATA sections.
        Dim network6_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network6_16, "network6_16.png")
        ' span.useronline-m-icon has specificity of one element plus one class, while .network-7
        ' has one class only. On an element carrying both classes, the mobile rule's background
        ' wins wherever both set it, regardless of their order in the sheet.
        Dim network7_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network7_16, "network7_16.png")
        ' .network-icon and span.useronline-m-icon both set width, height and margin-top with
        ' !important. For a span with both classes, the span rule is more specific, so the box is
        ' 10px square with a 4px top margin, not 16px with 0. The margin-right of 4px still comes
        ' from .network-icon.
        Dim network8_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network8_16, "network8_16.png")
        ' CSS class selectors match whole class tokens. .network-1 matches the class network-1
        ' only, never network-10 through network-17, so the single-digit and double-digit rules do
        ' not overlap.
        Dim network9_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network9_16, "network9_16.png")
        ' Each EmbedImageToSourcePath call stands alone and shares nothing with the others or with
        ' earlier calls of this method. The sheet is rebuilt in full each time, so changing a
        ' resource image changes the next returned CSS with no other step.
        Dim network10_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network10_16, "network10_16.png")

        ' The network rules sit after the mobile icon rules and before the dark theme block. No
        ' .dark-theme rule names a .network-N class, so the same icons and sizes apply whether or
        ' not the dark-theme class is present.
        Dim network11_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network11_16, "network11_16.png")
        ' A new network class belongs in the literal between .network-17 and the End Network Icons
        ' comment, in the same url('...') form. Elements only show it if they carry that class
        ' name, because nothing in this method ties classes to elements.
        Dim network12_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network12_16, "network12_16.png")
        ' Names inside <%= %> are resolved when the code is compiled. Misspelling network14_16
        ' inside the literal is a compile error, not an empty url() at run time. Removing one of
        ' these variables likewise fails to build until its rule is also removed.
        Dim network13_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network13_16, "network13_16.png")
        ' Each embedded value needs the exact pattern ]]><%= name %><![CDATA[ around it. The first
        ' part closes the CDATA section and the last reopens it. Without both, the expression text
        ' stays literal CSS instead of being replaced by the image source.
        Dim network14_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network14_16, "network14_16.png")
        ' These strings are locals and go out of scope at Return. Their text inside the returned
        ' CSS is all that remains, and nothing else in this method exposes them.
        Dim network15_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network15_16, "network15_16.png")
        ' The CDATA text opens and closes with a line break, so css itself starts and ends with a
        ' newline. The vbNewLine joins in the Return statement add one more, which keeps each
        ' appended sheet's first rule on a new line.
        Dim network16_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network16_16, "network16_16.png")
        ' network17_16 feeds .network-17, the last network rule, which sits just before the End
        ' Network Icons comment. With seventeen network classes and seventeen network variables,
        ' one variable per rule, removing either side alone leaves a rule with no value or a
        ' compile error.
        Dim network17_16 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.network17_16, "network17_16.png")

        ' The XML literal's .Value joins every CDATA section and every <%= %> result into one
        ' string. Each embedded image source therefore lands verbatim inside the CSS. CDATA keeps
        ' the CSS text from being read as XML markup.
        Dim css As String = <css><![CDATA[
.chat-pane .fixed{
top: 120px;
right:8px;
}
.pull-left{
float:left;
}
.pull-right{
float:right;
}
.clearfix{clear:both;display:block;}
.nav {
display: -ms-flexbox;
display: flex;
-ms-flex-wrap: wrap;
flex-wrap: wrap;
padding-left: 0;
margin-bottom: 0;
list-style: none;
}
.nav-tabs {
border-bottom: 1px solid #ddd;
position:fixed;
background-color:white;
width:100%;
z-index:1000;
padding-right: 51px;
left:0px;
right:0px;
padding-left:10px;
box-sizing: border-box;
}
.nav-tabs > li.tab{
position:relative;
float:left;
}
li.tab{
margin-right: 5px;
}
.nav-tabs-bg{
display:none;
}
.page-chat-bar .nav-tabs {
position: relative;
padding-left: 5px;
padding-right: 80px;
}
.nav-tabs li.dropdown {
position: absolute;
right: 0;
}
.nav-tabs li > a {
color: #333333;
/*margin-right: 5px;*/
padding: 10px 5px;
cursor:pointer;
}
.close:hover,
.close:focus {
color: black;
text-decoration: none;
cursor: pointer;
}
.dropdown-menu > li > .close {
top: 7px;
display: none;
}
.page-chat-bar .dropdown-menu > li span.badge {
display: inline-block;
background: #FF8E00;
}
.nav-tabs li.active > a, .nav-tabs li.active > a:hover, .nav-tabs li.active > a:focus {
color: #333;
}
.nav-tabs  li.msg-alert > .close {
color: #000;
}
.nav-tabs  li.msg-alert > a .badge {
background-color: #fff;
color: #333;
}
.nav-tabs {
margin-top: 0px;
}
.panel-body {
margin: 0;
padding: 0px 10px 0px 0px;
/*position:relative;
margin-top:100px;*/
/*position:fixed;*/
position: absolute; 
left:0px;
right:0px;
top:117px;
bottom: 0px\0;
width:100%\9;
width:auto;
overflow-y:auto;
overflow-x:hidden;
padding-left:10px;
}
.nav.nav-tabs  li.hidden-tab {
display: none !important;
}
/* end page chat bar */
/* tab GUI */
.nav-tabs  li.active > a, .nav-tabs  li.active > a:hover, .nav-tabs  li.active > a:focus {
border-color: #fff;
display: inline-block;
text-align: center;
}
.nav-tabs li > .close {
font-size: 16px;
position: absolute;
right: 0px;
top: 0;
cursor:pointer;
/*opacity: 0;
filter: alpha(opactity=0);*/
display:none;
padding:0px 0px 3px 3px;
}
.nav-tabs  li > .close:hover {
color:red;
}
.nav-tabs  li.tab {
margin-bottom: 0px;
display: flex;
/*text-align: center;*/
height: 59px !important;
position:relative;
/*float:left;*/
*float:left; /* IE7 */
}
.nav-tabs  li.tab:hover .close {
opacity: .5;
filter: alpha(opactity=50);
display: inline;
}
.nav-tabs  li.tab.active .tab-user-photo {
opacity: 1;
}
.nav-tabs  li.tab.active {
margin-bottom: 0px;
background: #fff;
}
.nav-tabs  li.tab.active > a, .nav-tabs  li.tab.active > a:hover, .nav-tabs  li.tab.active > a:focus {
border-bottom: 3px solid #318ce7;
}
.nav-tabs  li.tab > a:hover {
//border-color: #fff;
//border-bottom: 3px solid #ccc;
margin-bottom: 0px;
background: #fff;
}
.nav-tabs  li.tab > a {
display: inline-block;
padding-bottom: 5px;
margin-bottom: 0px;
width:60px;
height:59px;
}
.nav-tabs  li.tab.active .active-username {
color: #318ce7;
font-size: 11px;
}
.tab-user-photo span.header-status-icon {
height:11px;
width: 11px;
position: absolute;
top: 7px;
right: 1px;
border: 1px solid #fff;
margin-top: 20px;
margin-left: -5px;
}
.tab-user-photo > div {
position: relative;
margin-top: -4px;
}
.tab-user-photo {
width: 50px;
margin: 0 auto;
text-align: center;
/*opacity: 0.5;*/
padding:0px 7px;
}
.pane-user-photo > div > span > img {
width: 36px;
height: 36px;
border-radius: 50%;
margin-left: 0px !important;
}
.pane-user-photo {
margin-left: 0px;
width: 25px;
padding:0px 0px;
float:left\9;
}
.pane-user-photo > div {
 padding-top:4px;
position: fixed;
}
.pane-gc-photo {
padding: 0px 0px;
width: 50px;
margin-top: -3px;
}
.pane-user-photo span.header-status-icon {
height:9px;
width: 9px;
position: absolute;
bottom: 0px;
right: 1px;
border: 1px solid #fff;
margin-top: 20px;
margin-left: -5px;
}
.active-username {
font-size: 11px;
width: 100%;
overflow: hidden;
text-overflow: ellipsis;
white-space: nowrap;
}
span.useridle-icon {
background: #744E12;
border-radius: 50%;
}
span.useronline-icon {
background: #80C251;
border-radius: 50%;
}
span.useroffline-icon {
background: darkgrey;
border-radius: 50%;
}
.tab-content > .chat-pane.group-chat .logs { /*position: relative;top:0px !important;width: 80%;*/
float: left;
}
.tab-content > .chat-pane .logs {
top: 50px !important;
}
.tab-content > .chat-pane .logs > ul {
background: #fff;
}
li.tab span.badge {
font-size: 10px;
position: absolute;
top: 5px;
right: 5px;
color: #FF8E00 !important;
background: transparent !important;
}
.chat-pane{
display:none; 
}
.chat-pane.active{
display:block; 
}
.chat-pane-popup .name-panel{
top:0px;
}
.chat-pane-popup .panel-body{
top:58px;
}
.name-panel {
background: #F3F3F3;
padding: 6px 10px;
position: fixed;
z-index: 100;
display: inline-block;
width: 100%;
min-height: 58px;
top:60px;
left:0px;
right:0px;
text-overflow: ellipsis;
}
.name-holder{
width: calc(100% - 200px);
}
.nameellipsis{
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
height: 60px;
}
.name-panel .status > span.header-status-icon {
height: 7px;
width: 7px;
margin-top: 6px;
margin-right: -1px;
}
.name-holder{
float:left;
width:70%\9;
}
.name-panel .name {
color:#434651;
font-size: 17px;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
height: 25px;
line-height:20px;
font-weight:bold;
}
.name-margin {
margin-left:41px\0;
}
.cname-margin {
margin-top:7px;
margin-left:50px;
}
.name-panel .status {
font-size: 9px;
display: inline-block;
height:13px;
margin-top: -2px;
padding-left: 1px;
}
.name-panel.top .left-side {
width: 100%;
}
.name-panel.top .sep {
border-right: 1px solid #A5A2A5;
width: 6px;
height: 35px;
margin-top: 4px;
}
.name-panel.top .right-side {
/*width: calc(100% - 100px);
width: 50%;*/
margin-bottom: 0px;
padding-top: 3px;
}
.name-panel.top .right-side li{
float:left;
}
.name-panel.left {
width: 165px;
position:fixed;
bottom:0px;
overflow-x:hidden;
overflow-y:auto;
}
.name-panel.left .left-side {
width: 100%;
}
.name-panel.left .tab-content-header > ul > li {
position: relative;
top: -17px;
overflow: hidden;
white-space: nowrap;
text-overflow: ellipsis;
}
.name-panel.left.croom .tab-content-header > ul > li {
position: relative;
top: 0px;
}
/* End tab GUI*/
.tab-user-photo > div > span > img {
width: 36px;
height: 36px;

border-radius: 50%;
margin-left: 0px !important;
}
.arc {
font-size: 8px;
margin: 2px 0px;
white-space: nowrap;
text-overflow: ellipsis;
visibility: hidden;
margin-top: -11px;
display:none;
}
.user-name {
vertical-align:middle;
font-size: 10px;
text-align: center;
padding-top: 1px;
width: 50px;
display: block;
white-space: nowrap;
overflow: hidden;
}
li.tab.active .user-name{
color:#3D93E8;
}
li.tab .user-name.useridle-icon, li.tab.active .user-name.useridle-icon {
color:#744E12;
}
li.tab.active .user-name.useronline-icon,li.tab.active .user-name.useronline-m-icon {
color:green;                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                 
}
li.tab .user-name.useroffline-icon, li.tab.active .user-name.useroffline-icon,li.tab .user-name.useroffline-m-icon, li.tab.active .user-name.useroffline-m-icon {
color:grey;
}
li.tab.active .mnuarrow {
position: relative;
}
/*li.tab.active .mnuarrow:after, li.tab.active .mnuarrow:before {
top: 100%;
left: 50%;
border: solid transparent;
content: " ";
height: 0;
width: 0;
position: absolute;
pointer-events: none;
}
li.tab.active .mnuarrow:after {
border-color: rgba(136, 183, 213, 0);
border-bottom-color: #88b7d5;
border-width: 6px;
margin-left: -6px;
}
li.tab.active .mnuarrow:before {
border-color: rgba(194, 225, 245, 0);
border-bottom-color: #c2e1f5;
order-width: 13px;
margin-left: -13px;
}*/
.imgShade,.grpimgShade {
display: inline-block;
padding: 1px;
}
.grpimgShade {
padding: 0px;
margin:1px;
}
.imgShade img, .grpimgShade img {
opacity: 0.5;
}
.chat-pane-popup .imgShade img, .chat-pane-popup .grpimgShade img {
opacity: 1;
}
li.tab > a:hover .tab-user-photo .imgShade, li.tab > a:hover .tab-user-photo .grpimgShade, li.tab.active a:hover .tab-user-photo .imgShade, li.tab.active .tab-user-photo .imgShade {
border-radius: 50%;
box-shadow: 0px 0px 6px darkblue;
box-sizing: border-box;
}
li.tab > a:hover .tab-user-photo .imgShade, li.tab > a:hover .tab-user-photo .grpimgShade {
background: linear-gradient(to right, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%) 0px 0px rgba(0, 0, 0, 0);
}
li.tab.active a:hover .tab-user-photo .imgShade, li.tab.active .tab-user-photo .imgShade {
background: linear-gradient(to right, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%, rgb(49, 140, 231) 0%) 0px 0px rgba(0, 0, 0, 0);
}
li.tab.active .grpimgShade img, li.tab.active a:hover .grpimgShade img, li.tab.active a:hover .tab-user-photo .imgShade img, li.tab.active .tab-user-photo .imgShade img {
opacity: 1;
}
.nav > li > a > img {
height: 27px;
width: 27px;
}
/* status-bar */
.status-bar:after {
clear: both;
display: table;
content: '';
}
.status-bar .status {
float: left;
}
.status-bar .buttons {
float: right;
}
.status-bar .buttons .secure-btn {
color: #bfbfbf;
float: left;
margin-right: 5px;
}
.status-bar .buttons .secure-btn.start {
color: Orange;
}
.status-bar .buttons .secure-btn.hideotr {
display: none;
}
.status-bar .buttons .secure-btn.showotr {
display: block;
}
.status-bar .buttons .emotion-btn {
float: left;
}
.status-bar .buttons .dropdown-menu {
margin: 0 !important;
width: 285px;
}
.status-bar .buttons a.dropdown-toogle {
color: #656565;
float: left;
padding: 5px;
}
.status-bar .buttons a .fa {
font-size: 18px;
}
.status-bar .buttons ul li {
float: left;
}
.status-bar .buttons .dropdown-menu > li > a {
padding: 3px;
}
.status-bar .buttons .dropdown-menu > li > a:hover {
background-color: #fff;
}
.status-bar .buttons .dropdown-menu .divider {
height: 0px;
background-color: #fff;
}
/* End Status Bar*/
.send-message {
position: fixed;
bottom: 0;
left: 0;
right: 0;
height: 100px;
}
.chat-pane .send-message .form-control, .chat-pane .send-message .form-control:focus {
border-bottom: 0;
}
.send-message .input-group {
display: block;
}
.form-control {
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
font-size: 13px;
font-weight: 400;
color: #333;
border-radius: 0;
-webkit-box-shadow: none;
box-shadow: none;
-webkit-transition: border-color ease-in-out .15s, box-shadow ease-in-out .15s;
transition: border-color ease-in-out .15s, box-shadow ease-in-out .15s;
}
.form-control:focus {
border-color: #66afe9;
outline: 0;
-webkit-box-shadow: none;
box-shadow: none;
}
.form-control::-moz-placeholder {
color: #999;
opacity: 1;
}
.form-control:-ms-input-placeholder {
color: #999;
}
.form-control::-webkit-input-placeholder {
color: #999;
}
.form-control[disabled], .form-control[readonly], fieldset[disabled] .form-control {
cursor: not-allowed;
background-color: #e6e6e6;
opacity: 1;
}
textarea.form-control {
height: auto;
width:100%;
}
.send-message .form-control, .send-message .form-control:focus {
border:1px solid #66afe9;
border-left: 0;
border-right: 0;
border-bottom: 0;
border-radius: 0;
box-shadow: 0;
}
.fa-smile-o:before{
content:"\f118"
}
.margin-top-5 {
margin-top: 5px !important;
}
.margin-left-5 {
margin-left: 5px !important;
}
.margin-right-5 {
margin-right: 5px !important;
}
.margin-bottom-5 {
margin-bottom: 5px !important;
}
.margin-top-35 {
margin-top: 35px !important;
}
.margin-left-10 {
margin-left: 10px !important;
}
.margin-top-10 {
margin-top: 10px !important;
}
.margin-right-10 {
margin-right: 10px !important;
}
/* group */
.group, .group ul, .group li {
list-style: none;
margin: 0;
padding: 0;
}
.group li {
width: 100%;
 }
.group > .group-title {
display: inline;
font-size: 14px;
padding: 0px;
}
.group.offline > .group-title {
color: #333;
}
.group > li > .user-list > li > a {
color: #000000;
display: block;
height: 50px;
padding: 5px 20px 0 60px;
position: relative;
}
.group > li > .user-list.in {
display: block;
   
}
.group > li > .user-list {
display: none;
}
.user-list li.list{clear:both;line-height:17px; position:relative;}
.group.offline > li > .user-list > li > a, .group.search-group > li > .user-list > li > a.offline, .group.search-group li.offline > a {
opacity: 0.5;
filter: alpha(opacity=50);
}
.group.offline > li > .user-list > li > a .user-status, .group.search-group > li > .user-list > li > a.offline .user-status, .group.search-group li.offline > a .user-status {
color: #989898;
}
.group > li > .group-title .fa.arrow {
float: right;
}
/* End Group */
.tab-content-header .fa.pull-left {
margin-right: 0px;
}
.tab-content-header .group > .group-title .fa.arrow:before {
width: 15px;
}
.tab-content-header .title-bar {
color: #666; /*position: relative;top: 2px;position: absolute;*/
line-height: 14px;
}
.tab-content-header .group > .group-title {
display: block;
font-size: 12px;
padding: 0px;
}
.tab-content-header .group > .group-title .group-name {
color: #333333;
display: inline-block;
margin-top: 3px;
font-size: 11px;
 cursor:pointer;
}
.tab-content-header.left .group > .group-title .box-usercnt {
background: #EFE7E7;
padding: 5px;
margin-right: 0px !important;
width: 100%;
}
.tab-content > .chat-pane.group-chat .logs { /*position: relative;top:0px !important;width: 80%;*/
float: left;
}
.tab-content > .chat-pane .logs {
top: 50px !important;
}
.tab-content > .chat-pane .logs > ul {
background: #fff;
}
.group > .group-title .fa.arrow:before {
content: "\f0da";
display: block;
font-size: 20px;
width: 20px;
}
.group > li.open > .group-title .fa.arrow:before {
content: "\f0d7";
display: block;
font-size: 20px;
width: 20px;
}
.group-arrow {
vertical-align: middle;
cursor: pointer;
margin: -2px 2px 0px 2px;
}
.hide{display:none !important;}
.show{display:block !important;}
#ruser{
display:none;
position: absolute;
border:1px solid #B2B2B2;
width:100px;  
background:#F9F9F9;
box-shadow: 3px 3px 2px #E9E9E9;
// border-radius:4px;
}
#ruser li:hover{
background:#eaf3fd;
}
.user-list li.list .dname{
width: 88%;
white-space: nowrap;
overflow: hidden;
text-overflow: ellipsis;
}
.right-side .dname{
font-size:11px;
}
.right-side img{
float:left;
margin: 4px 2px 0px 8px;
}
.right-side span{
float:left;
}
.user-list li.list span{
float:left;
}
.user-list li.list img{
float:left;
margin:5px 5px 0px 0px;
width: 7px;
height: 7px;
}
img.tab-hash{
border-radius: 0% !important;
height:25px !important;
width:25px !important;
margin-top:5px;
margin-left:-1px;
}
.panel-body-move{
/*margin-left:170px;*/
left:180px;
top:60px;
}
.right-side .user-list{
list-style:none;
margin:0px;
padding:0px;

}
.tab-content-header{
padding-top:0px;
margin-top:-1px;
}
.name-panel.top .right-side{
padding-top:3px;
}
.group .user-list{
padding-top:5px !important;
padding-left:2px;
}
.chat-top-icons {
position: absolute;
right: 6px;
top: 11px;
cursor: pointer;
}
.chat-pane-popup .chat-top-icons{
top: 10px;
}
.chat-top-icons li{
float:left;
padding:0px 5px;
position: relative;
}
.notify-label {
color: #838383;
font-family: "Open Sans" ,Segoe UI,Calibri,Candara,Arial,sans-serif;
padding: 5px 10px;
background: #F3F3F3;
border-radius: 15px;
clear: both;
position:absolute;
top:50px;
right:-5px;
cursor:default;
display:none;
white-space:nowrap;
}
.more-tab{
position:absolute;
right:0px;
top:9px;
display:none;
}
.more-tab a{
padding:10px 7px;
}
.caret {
display: inline-block;
width: 0;
height: 0;
margin-left: 2px;
vertical-align: middle;
border-top: 4px solid;
border-right: 4px solid transparent;
border-left: 4px solid transparent;
}
.more-tab img{
width:auto !important;
height:auto !important;
vertical-align:middle;
}
.hidden-more-tab{
right:12px;
top:36px;
left:auto;
}
.hidden-more-tab-users{
list-style:none;
padding:0px;
margin:0px;
display: inline-table;
width:100%;
padding:5px 0px;
}
.hidden-more-tab-users li {
padding:5px 30px 5px 10px;
cursor:pointer;
position: relative;
}
.hidden-more-tab-users li:hover {
background-color:#f0f0f0;
}
.more-tab .popover-content{
padding:0px;
max-height:200px;
min-width:100px;
}
.new-message {
height: 22px;
width: 22px;
position: absolute;
right: 4px;
top:6px;
/*border: 1px solid #FF8E00;
background: #FF8E00;*/
border-radius: 50%;
display:none;
background-image: url("]]><%= message_notification_icon %><![CDATA[");
background-position: center;
background-repeat: no-repeat;
}
 li.tab .tab-user-photo .imgShade.newmessageshade{
box-shadow: 0  0  4px  orange;
border:solid 1px orange;
border-radius: 50%;
padding: 0px;
}   
.chat-ack{
display:none;
}
.h-more-user-count{
padding-left:5px;
font-size:11px;
}
.chat-top-icons ul{
list-style:none;
}
.user-status, .user-status-label{
display:inline;
vertical-align:middle;
}
.user-status-label{
line-height: 12px;
font-size:11px;
padding-top:3px;
}
.hidden-more-tab-users .name{
padding-right:15px; 
}
.hidden-more-tab-users .new-message{
top:3px;
right:18px;
}
.nav-tabs  li > a.alert {
background-color:orange;
}
.croom-header{
width:36px;
height:36px;
display:inline-block;
}
.right-side .user-list .dname {
font-size: 11px;
}
.name-panel-popup .name{
margin-left:20px;
margin-top:4px;
width: calc(100% - 180px);
text-overflow: ellipsis;
}
.name-panel-popup.left .name{
width: calc(100% - 90px);
}
.name-panel-popup .croom-header{
height:30px;
}
img.croom-headerphoto{
border-radius: 50%;
height:25px !important;
width:25px !important;
margin-top:5px;
margin-left:-1px;
}
.name-panel-popup .tab-content-header{
padding-top:1px;
}
.gc-remove-user{
left: 35px;
top: 16px;
cursor: pointer;
}
.dname.selected{
background-color:#E5F1FE;
}
.name.name-icon{
margin-right:24px;
width: calc(100% - 35px) !important;
}
.name-panel-popup.left .name.name-icon{
margin-right: 0px;
width: calc(100% - 70px) !important;
}
/*** Badge Start ***/
.tab-badge{
position: absolute;
left: 5px;
top: 21px;
display:none;
}
.hidden-more-tab-users .tab-badge {
left:unset;
right:9px;
}
.tab-badge-num {
box-sizing:border-box;
font-family: 'Trebuchet MS', sans-serif;
background-color: #FF6C00;
cursor:default;
border-radius: 50%;
color: #fff;
font-weight:bold;
font-size: 1rem;
letter-spacing:-.1rem;
line-height:1.55;
margin-top:-1rem;
margin-left:.1rem;
border:1px solid #fff;
text-align: center;
display:inline-block;
width: 15px;
height: 15px;
box-shadow: 1px 1px 5px rgba(0,0,0, .2);
animation: pulse 1.5s 1;
}
.tab-badge-num:after {
content: '';
position: absolute;
top:0px;
left:0px;
border:2px solid #FF6C00;
opacity:0;
border-radius: 50%;
width:100%;
height:100%;
animation: sonar 1.5s 1;
}
@keyframes sonar { 
0% {transform: scale(.9); opacity:1;}
100% {transform: scale(2);opacity: 0;}
}
@keyframes pulse {
0% {transform: scale(1);}
20% {transform: scale(1.4);} 
50% {transform: scale(.9);} 
80% {transform: scale(1.2);} 
100% {transform: scale(1);}
}
/*** Badge End ***/
body{
background:#ffffff;
}
.panel-body{
background:#ffffff;
}
.nav-tabs,.nav-tabs  li.tab.active,.nav-tabs  li.tab > a:hover{
background:#FAFAFA;
}
.name-panel .name{
background: transparent;
}
.name-panel{
background:#F1F1F1;
}
.datebox,.todaydatebox,.yesterdaydatebox{
background:#d8d8d8;
}
.dashedline{
border-bottom-color:#d8d8d8;
}


.grpimgShade{
background:none !important;
}
li.tab.active .grpimgShade {
box-shadow: 0px 0px 6px rgb(49, 140, 231) !important;
}
.drag-drop-notification{
position:fixed;
top:132px;
z-index: 1000;
left: 50%;
margin-left: -170px\0;
width: 380px\0;
text-align:center;
}
.chat-pane-popup .drag-drop-notification{
top:72px;
}
.drag-drop-notification .radius_box{
color:#939393;
border: 2px solid #D4D4D4;
}
span.useronline-m-icon, span.useroffline-m-icon {
width:10px !important;
height:10px !important;
margin-top:4px !important;
}
span.useronline-m-icon {
background: url(']]><%= mobile_online_img %><![CDATA[');
}
span.useroffline-m-icon {
background: url(']]><%= mobile_idle_img %><![CDATA[');
}
/***  Network Icons ***/
.network-icon {
vertical-align: middle;
display: inline;
width: 16px !important;
height: 16px !important;
margin-top: 0px !important;
margin-right:4px;
}
.network-1 {
background: url(']]><%= network1_16 %><![CDATA[');
}
.network-2 {
background: url(']]><%= network2_16 %><![CDATA[');
}
.network-3 {
background: url(']]><%= network3_16 %><![CDATA[');
}
.network-4 {
background: url(']]><%= network4_16 %><![CDATA[');
}
.network-5 {
background: url(']]><%= network5_16 %><![CDATA[');
}
.network-6 {
background: url(']]><%= network6_16 %><![CDATA[');
}
.network-7 {
background: url(']]><%= network7_16 %><![CDATA[');
}
.network-8 {
background: url(']]><%= network8_16 %><![CDATA[');
}
.network-9 {
background: url(']]><%= network9_16 %><![CDATA[');
}
.network-10 {
background: url(']]><%= network10_16 %><![CDATA[');
}
.network-11 {
background: url(']]><%= network11_16 %><![CDATA[');
}
.network-12 {
background: url(']]><%= network12_16 %><![CDATA[');
}
.network-13 {
background: url(']]><%= network13_16 %><![CDATA[');
}
.network-14 {
background: url(']]><%= network14_16 %><![CDATA[');
}
.network-15 {
background: url(']]><%= network15_16 %><![CDATA[');
}
.network-16 {
background: url(']]><%= network16_16 %><![CDATA[');
}
.network-17 {
background: url(']]><%= network17_16 %><![CDATA[');
}
/***  End Network Icons ***/
/*** Dark Theme ***/
.dark-theme .dashedline{
border-bottom-color: #474747;
}
.dark-theme .datebox, .dark-theme .todaydatebox, .dark-theme .yesterdaydatebox{
background: #474747;
}
.dark-theme .datefont, .dark-theme .monthfont, .dark-theme .todaydatefont{
color:#858585;
}
.dark-theme .popover{
color:#1E1E1E;
}
/*** End Dark Theme ***/
]]></css>.Value


        ' The scroll-tab CSS and overlay CSS are appended after this sheet. Where they match the
        ' same elements with equal specificity, they win over the rules above, so reordering the
        ' three parts changes which rule applies.
        Return css & vbNewLine & IBROWSER_WINDOW_VIEW.GetHorizontalScrollTabsCSS() & vbNewLine & GetOverlayCSS()

    End Function

#End Region


End Class
