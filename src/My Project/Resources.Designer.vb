' My.Resources: the images and icons that the program names. The art is not part of the project's files,
' so every name is a blank placeholder made from one shared blank file (Blank.png, Blank.ico).
Namespace My.Resources

    Friend Module Resources

        Private _resourceManager As PlaceholderResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _resourceManager Is Nothing Then _resourceManager = New PlaceholderResourceManager()
                Return _resourceManager
            End Get
        End Property

        Friend Function BlankImage() As Bitmap
            Using s = GetType(PlaceholderResourceManager).Assembly.GetManifestResourceStream("TortaTro.Blank.png")
                Return New Bitmap(s)
            End Using
        End Function

        Friend Function BlankIcon() As Icon
            Using s = GetType(PlaceholderResourceManager).Assembly.GetManifestResourceStream("TortaTro.Blank.ico")
                Return New Icon(s)
            End Using
        End Function

        Friend ReadOnly Property Closegc() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Closegc1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property DisplayDetails() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Display_Details_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property DownArrow2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property DownArrow2_Blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Emotion2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Emotion2_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Escape() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Escape_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Filters() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Filters_bluse_1_() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property GC1_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property GC2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property GCicon1() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property General() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property General_blue_1_() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Male_online() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Notifyoff2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Notifyoff2_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Notifyon2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Notifyon2_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property OM_icon() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property OM_icon_grey() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property Preset() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Preset_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property SearchArrow3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Star1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property Star1_Blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property UpArrow2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property UpArrow2_Blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ViewLog_Blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property accept() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_20_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_20_green() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_20_grey() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_dark() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_icon1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_icon_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_icon_orange() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_icons_send() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ack_icons_thin_bg() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add2_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_n() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_n_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_rec_g4() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_rec_g4_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_rec_green3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_user1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property add_user1_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ann3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property announ() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property announ_blue2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property announcementrecent2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow1s() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow2s() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow2s_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow_blink_orange() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow_g_new_down() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow_g_new_right() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow_new_down2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrow_new_right2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrowbb() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property arrowdd2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property attachment() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property attachment_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property btn_sel2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property btn_unsel2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property bubble_bullets() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property bullets9() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property buzz4() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property buzz4_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property c_gc() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property c_gc_10() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property c_gc_w() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property c_hash() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property c_hash_w() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property cancel_new2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property cgc() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property chat() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property chat_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property chat_bubble() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property chat_bubble1() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property chat_right_arrow2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property close2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property close3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property closegc2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property delete() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property delete2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property delete2_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property delete_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property deletemenu() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property dot_v() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property dot_v_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property double_arrow_left_13() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property double_arrow_left_13_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property double_arrow_right_13() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property double_arrow_right_13_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property down_arrow_trans() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property download1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property edit() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property edit_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property edit_16_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property edit_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property editmenu() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property emaill() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property exit3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property exit3_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property file_send_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property file_send_s() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property gallery3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property gallery3_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property gc_new() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property gc_new_blue_1_() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property grey_cross() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property hash() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property hash_10() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property hash_16() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property hash_dark_18() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property hash_dark_20() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property hash_dark_20_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property help_16_2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property history_14_3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property history_14_3_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property idlechat() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property info_sel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property info_unsel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property leftmenu() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property leftmenu_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property load_20() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property load_20_2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property loader_20() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property lock_20() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property lock_open_20() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property lockgreen() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property locksettings() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property locksettings_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ls_1__blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ls_38() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ls_connect_1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ls_disconnect_1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ls_s() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mail_alert() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property max1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property max2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property max3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property message_notification() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property micoffc() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property micoffc_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property miconc() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property miconc_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property min2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property min3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property minus() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property minus_blue_1_() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mobile2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mobile_offline2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mobile_offline_5() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mobile_offline_7() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mobile_online_5() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property mobile_online_7() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property more() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property more_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network10_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network11_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network12_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network13_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network14_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network15_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network16_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network17_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network1_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network2_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network3_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network4_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network5_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network6_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network7_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network8_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property network9_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property none() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property none_ghost() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property notification_8() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property notification_withoutfill() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property office_wall_18() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property offline() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property om_icon1() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property om_icon32() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property om_idle() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property om_mail() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property online() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property openfile() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property ot_25_g() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property peer_server() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property photo1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property photo2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property play1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property play1_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property plugin_sep() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property preset2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property preset2_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property print_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property print_grey() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property refresh() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property refresh_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property refreshsound_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property refreshsound_grey() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property refreshvideo() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property refreshvideo_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property remote_desktop_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property remote_desktop_grey() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property remote_desktop_o() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property remote_desktop_play() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property remote_desktop_stop() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property replymsgarrow() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property restore() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property restore2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property restore3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property right_arrow_trans() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property save() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_icon_3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_icon_3_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_left_new3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_left_new_active_dark() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_left_new_dark() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_right_new3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_right_new_active_dark() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property search_right_new_dark() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property send_arrow() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property send_arrow2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property send_arrow2_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property settings_sel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property settings_unsel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property snip2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property snip2_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property snipping_sel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property star_n5() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property star_n5_blue_1_() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property starg() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property stary() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property status1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property status1_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property task_n2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property task_n2_b() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property text1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property text1_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property tick_grey() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property user_online_new() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property user_sel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property user_unsel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property useridle2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property useridle3() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property useridle4() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property useroffline1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_10_small() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_call_accept_25_green() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_call_accept_32_green() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_chat_small5() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_con_blue_n() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_con_n() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_o() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_play() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_stop() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_unsel() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property video_unsel_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property view_desktop_s() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property view_desktop_s_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_call_accept_32_green() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_call_accept_green_25() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_call_close_25() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_call_close_32() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat1() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat1_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat_blue() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat_o() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat_small10() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat_small5() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voice_chat_stop() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property voicechat_play() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property wall_sel2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property wall_unsel2() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

        Friend ReadOnly Property wallnew_12() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property wallnew_16() As Bitmap
            Get
                Return BlankImage()
            End Get
        End Property

    End Module

    ' Looks up resources by name (ModCommon.GetResourceImage): a name of the list above gives its placeholder.
    Friend Class PlaceholderResourceManager
        Inherits Global.System.Resources.ResourceManager

        Public Overrides Function GetObject(name As String, culture As Global.System.Globalization.CultureInfo) As Object
            Dim p = GetType(Resources).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
            If p Is Nothing OrElse p.Name = "ResourceManager" Then Return Nothing
            Return p.GetValue(Nothing)
        End Function

        Public Overrides Function GetObject(name As String) As Object
            Return GetObject(name, Nothing)
        End Function
    End Class
End Namespace
