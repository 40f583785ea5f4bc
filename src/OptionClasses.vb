' Option groups stored by UserSettings (each property under the key of its Settings attribute).
Friend Class DefaultAttributes
    ''' <summary>
    ''' The Type string is the stored key, not the property name, so a property can be renamed
    ''' without touching the key. Changing a key string such as chkHidePhoto points the property at
    ''' a different entry.
    ''' </summary>
    <Settings(Type:="chkHidePhoto")> Public Property HidePhoto As Boolean = False
    <Settings(Type:="chkFavouriteUsers")> Public Property FavouriteUsers As Boolean = True
    <Settings(Type:="chkRecentUsers")> Public Property RecentUsers As Boolean = True
    ''' <summary>
    ''' WindowView and CompactView are Strings. CompactView starts as the text "False", not a
    ''' Boolean like the chk switches around it.
    ''' </summary>
    <Settings(Type:="WindowView")> Public Property WindowView As String = "Tabbed"
    <Settings(Type:="CompactView")> Public Property CompactView As String = "False"
    <Settings(Type:="chkStatuspopup")> Public Property StatusPopup As Boolean = True
    <Settings(Type:="chkOfflineUser")> Public Property OfflineUser As Boolean = False
    <Settings(Type:="chkSignOut")> Public Property SignOut As Boolean = False
    <Settings(Type:="chkChatidle")> Public Property ChatIdle As Boolean = False
    <Settings(Type:="chkAddOffline")> Public Property AddOffline As Boolean = True
    <Settings(Type:="AutoSwitchNewTab")> Public Property AutoSwitchNewTab As Boolean = True
    <Settings(Type:="cboChatHistory")> Public Property ChatHistory As String = "Today"
    <Settings(Type:="cboPopup")> Public Property Popup As String = "In Minimized State"
    <Settings(Type:="chkBottom")> Public Property Bottom As Boolean = False
    ''' <summary>
    ''' colormode and updateinterval hold digit strings ("2", "700") rather than Integers, so any
    ''' numeric use needs a parse of the text.
    ''' </summary>
    <Settings(Type:="colormode")> Public Property colormode As String = "2"
    <Settings(Type:="updateinterval")> Public Property updateinterval As String = "700"
    <Settings(Type:="sharecursor")> Public Property sharecursor As Boolean = True
    <Settings(Type:="controldesktop")> Public Property controldesktop As Boolean = True
    ''' <summary>
    ''' The five sound switches are keyed chklogin, chklogout, chkmessage, chkring and chkBuzz, with
    ''' casing unlike their property names, and all start True.
    ''' </summary>
    <Settings(Type:="chklogin")> Public Property IsLoginSound As Boolean = True
    <Settings(Type:="chklogout")> Public Property IsLogoutSound As Boolean = True
    <Settings(Type:="chkmessage")> Public Property IsMessageSound As Boolean = True
    <Settings(Type:="chkring")> Public Property IsRingSound As Boolean = True
    <Settings(Type:="chkBuzz")> Public Property IsBuzzSound As Boolean = True
    <Settings(Type:="ShowToolBar")> Public Property ShowToolBar As Boolean = True
    ''' <summary>
    ''' These two keys do not follow the property names: ShowPopupMessage is stored as chkGenpopup
    ''' and ConfirmationExit as chkGenexit.
    ''' </summary>
    <Settings(Type:="chkGenpopup")> Public Property ShowPopupMessage As Boolean = False
    <Settings(Type:="chkGenexit")> Public Property ConfirmationExit As Boolean = False
    <Settings(Type:="chkStartup")> Public Property LoadStartup As Boolean = False
    <Settings(Type:="chkSpellCheck")> Public Property SpellCheck As Boolean = False
    <Settings(Type:="chkClickChat")> Public Property ClickChat As Boolean = False
    <Settings(Type:="chkIdle")> Public Property ShowIdle As Boolean = False
    ''' <summary>
    ''' IdleMinute is a String, initially "10", kept under cboIdle beside the chkIdle switch.
    ''' </summary>
    <Settings(Type:="cboIdle")> Public Property IdleMinute As String = "10"
    <Settings(Type:="chkAutocopy")> Public Property AutoCopy As Boolean = True
    <Settings(Type:="chkPath")> Public Property NetworkPath As Boolean = False
    <Settings(Type:="chkLeaveGC")> Public Property LeaveGC As Boolean = False
    <Settings(Type:="duplex")> Public Property Duplex As Boolean = False
    <Settings(Type:="echocancel")> Public Property EchoCancel As Boolean = False
    <Settings(Type:="cboLanguage")> Public Property Language As String = "English"
End Class

''' <summary>
''' UserUpdatedDate, GroupUpdatedDate and RefreshDate use the same keys as UpdatedDatesAttributes,
''' so both classes name the same three entries and a key change has to be made in both.
''' </summary>
Friend Class ServerAttributes
    ''' <summary>
    ''' Neither Boolean has an initializer, so both start False; the four Strings start empty.
    ''' </summary>
    <Settings(Type:="ServerLessCommunication")> Public Property ServerLessCommunication As Boolean
    <Settings(Type:="PreviousGroupChatMessage")> Public Property PreviousGroupChatMessage As Boolean
    <Settings(Type:="ServerVersion")> Public Property ServerVersion As String = String.Empty
    <Settings(Type:="UserUpdatedDate")> Public Property UserUpdatedDate As String = String.Empty
    <Settings(Type:="GroupUpdatedDate")> Public Property GroupUpdatedDate As String = String.Empty
    <Settings(Type:="RefreshDate")> Public Property RefreshDate As String = String.Empty
End Class

Friend Class ScreenClipperOptions
    ''' <summary>
    ''' Linewidth starts as "2", the colours, font name and font size start empty, and the three
    ''' font style flags start False.
    ''' </summary>
    <Settings(Type:="snipLinewidth")> Public Property Linewidth As String = "2"
    <Settings(Type:="snipForecolor")> Public Property Forecolor As String = String.Empty
    <Settings(Type:="snipFillcolor")> Public Property Fillcolor As String = String.Empty
    <Settings(Type:="snipTextcolor")> Public Property Textcolor As String = String.Empty
    <Settings(Type:="snipFontName")> Public Property FontName As String = String.Empty
    <Settings(Type:="snipFontSize")> Public Property FontSize As String = String.Empty
    <Settings(Type:="snipFontBold")> Public Property FontBold As Boolean
    <Settings(Type:="snipFontItalic")> Public Property FontItalic As Boolean
    <Settings(Type:="snipFontUnderline")> Public Property FontUnderline As Boolean
    ''' <summary>
    ''' The property is named snipcontrol in lower case, but its key is snipControl.
    ''' </summary>
    <Settings(Type:="snipControl")> Public Property snipcontrol As String = String.Empty
End Class

Friend Class ChatThemeOptions
    <Settings(Type:="ChatThemeFile")> Public Property ChatThemeFile As String = String.Empty
End Class

Friend Class FavouriteGroups
    ''' <summary>
    ''' bge is the only property in these classes whose attribute sets IsBigValue. Its key,
    ''' FavouriteGroups, is also the class name.
    ''' </summary>
    <Settings(Type:="FavouriteGroups", IsBigValue:=True)> Public Property bge As String = String.Empty
End Class

Friend Class SortOptions
    ''' <summary>
    ''' A new SortOptions starts at SortType.Groups.
    ''' </summary>
    <Settings(Type:="SortType")> Public Property sorttype As SortType = SortType.Groups
End Class

Friend Class OutputPluginAttributes
    ''' <summary>
    ''' The window's position, size, state and stand-alone setting are all Strings, empty until set,
    ''' so numeric or Boolean use needs parsing.
    ''' </summary>
    <Settings(Type:="OutputWallTop")> Public Property OutputWallTop As String = String.Empty
    <Settings(Type:="OutputWallLeft")> Public Property OutputWallLeft As String = String.Empty
    <Settings(Type:="OutputWallWidth")> Public Property OutputWallWidth As String = String.Empty
    <Settings(Type:="OutputWallHeight")> Public Property OutputWallHeight As String = String.Empty
    <Settings(Type:="OutputWallWindowState")> Public Property OutputWallWindowState As String = String.Empty
    <Settings(Type:="OutputWallStandAlone")> Public Property OutputWallStandAlone As String = String.Empty
End Class

''' <summary>Last update dates of the user/group lists from the server (saved with the server options).</summary>
Friend Class UpdatedDatesAttributes
    ''' <summary>
    ''' All three start empty, like their ServerAttributes counterparts under the same keys.
    ''' </summary>
    <Settings(Type:="UserUpdatedDate")> Public Property UserUpdatedDate As String = String.Empty
    <Settings(Type:="GroupUpdatedDate")> Public Property GroupUpdatedDate As String = String.Empty
    <Settings(Type:="RefreshDate")> Public Property RefreshDate As String = String.Empty
End Class
