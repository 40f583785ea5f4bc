' Orders the rows of a user list, where each row is one string whose fields are split on
' TXTSEPARATOR, for any caller that accepts a Comparer(Of String). Field 0 holds the nickname or
' group name and field 1 a type code ("G", "CG", "O", "C", "CU", "CGU", "U", "OU"). Compare reads
' more fields depending on the type, applies user-against-user rules driven by the shared view
' flags (SHOW_FAVOURITE_USERS, RECENT_TAB_SELECTED, ALL_USERS_TAB_SELECTED,
' OFFLINEUSER_SEPARATEGROUP, SORT_VIEW, filter), and then picks a rule from a table of type pairs.
' Favourite groups and users, checked through IsFavouriteGroup and IsFavouriteUser, and the flag
' in field 7 pull rows forward. Pairs that no rule separates, and rows that fail to parse, give 0.
Imports OM.Common

Partial Public Class frmUsers
    Inherits Form

    Partial Public Class CDataGridViewComparer
        Inherits Comparer(Of String)

        ''' <summary>
        ''' Returns a negative number when x goes above y, a positive number when it goes below, and
        ''' 0 when no rule separates them. Both rows are parsed into nickname, type, group id, group
        ''' order, user order and flag; shared user rules run next, then a rule chosen by the pair
        ''' of types. Every path either returns inside the Try or reaches the NNNN label, which
        ''' returns 0.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As String, ByVal y As String) As Integer
            Dim xstr As String = x
            Dim ystr As String = y
            ' A row with no separator splits into a one-element array, so reading index 1 below
            ' throws and the outer Catch makes the pair compare as 0.
            Dim xArr() As String = Split(xstr, TXTSEPARATOR)
            Dim yArr() As String = Split(ystr, TXTSEPARATOR)
            Dim xType As String = xArr(1)
            Dim yType As String = yArr(1)
            Dim xNickName As String = xArr(0)
            Dim yNickName As String = yArr(0)

            ' Text handed to UserID for the favourite-user checks: field 3 for user rows, field 0
            ' for group-like rows.
            Dim xtxt2 As String = ""
            Dim ytxt2 As String = ""

            Dim xGroupID As String = ""
            Dim yGroupID As String = ""

            ' Group and user orders stay text and are compared with String.Compare, so "10" sorts
            ' before "9". Whether a row's group order is empty decides, further down, whether the
            ' user orders are consulted at all.
            Dim xGroupOrder As String = ""
            Dim yGroupOrder As String = ""

            Dim xUserOrder As String = ""
            Dim yUserOrder As String = ""
            Dim xIsFav As Boolean = False
            Dim yIsFav As Boolean = False
            Try
                ' Group-like rows use their own name as group id, so a group header and the user
                ' rows whose field 4 holds that name share a group id.
                If (xType = "G" OrElse xType = "CG" OrElse xType = "O" OrElse xType = "C") Then
                    xGroupID = xArr(0)
                    xtxt2 = xArr(0)
                    ' Renaming "CG" to "G" sends the row through every "G" rule below; the y side
                    ' does the same.
                    If xType = "CG" Then
                        xType = "G"
                    End If
                    xGroupOrder = xArr(5)

                    xUserOrder = xArr(6)
                    If xType = "G" Then
                        ' For a "G" row that has a group order, field 4 replaces field 6 as its
                        ' user order, and that value is what the header rules test with Equals
                        ' against a user row's field 6.
                        If (Not xGroupOrder.Equals("")) Then
                            xUserOrder = xArr(4)
                        End If
                    End If
                    xIsFav = Func.CBoolean(xArr(7))

                Else
                    ' A short x user row is logged here and keeps whatever was read before the
                    ' failure. For example, with only six fields, the group id and group order are
                    ' set, then index 6 throws, leaving the user order empty and the flag False.
                    ' Field 3 is read outside this Try, so a row with fewer than four fields still
                    ' ends in the outer Catch.
                    Try
                        xGroupID = xArr(4)
                        xGroupOrder = xArr(5)
                        xUserOrder = xArr(6)
                        xIsFav = Func.CBoolean(xArr(7))

                    Catch ex As Exception
                        Func.LogData(ex)
                    End Try
                    xtxt2 = xArr(3)
                End If

                If (yType = "G" OrElse yType = "CG" OrElse yType = "O" OrElse yType = "C") Then
                    yGroupID = yArr(0)
                    ytxt2 = yArr(0)
                    If yType = "CG" Then
                        yType = "G"
                    End If
                    yGroupOrder = yArr(5)
                    yUserOrder = yArr(6)
                    If yType = "G" Then
                        If (Not yGroupOrder.Equals("")) Then
                            yUserOrder = yArr(4)
                        End If
                    End If

                    ' The y side parses field 7 with CBool and has no inner Try, so a short y row,
                    ' or a field 7 that CBool cannot convert, ends in the outer Catch and the pair
                    ' compares as 0.
                    yIsFav = CBool(yArr(7))
                Else
                    yGroupID = yArr(4)
                    ytxt2 = yArr(3)
                    yGroupOrder = yArr(5)
                    yUserOrder = yArr(6)
                    yIsFav = CBool(yArr(7))
                End If

                ' Outside the favourites-only view (favourites shown while neither the recent tab
                ' nor the all-users tab is selected), user pairs are settled here. Two "U" rows
                ' always enter. A "U"/"OU" mix or two "OU" rows enter only when offline users are
                ' not a separate group, SORT_VIEW is Groups and filter is off. Every branch inside
                ' returns.
                If Not (SHOW_FAVOURITE_USERS AndAlso (Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED)) Then
                    If ((xType = "U") AndAlso (yType = "U")) OrElse ((Not OFFLINEUSER_SEPARATEGROUP AndAlso (SORT_VIEW = SortType.Groups AndAlso (Not filter))) AndAlso (((xType = "OU") AndAlso (yType = "OU")) OrElse (((xType = "U") AndAlso (yType = "OU")) OrElse ((xType = "OU") AndAlso (yType = "U"))))) Then
                        ' Size sort, the favourites case (which here can only mean the recent tab
                        ' is selected) and same-group pairs share one rule. With filter and
                        ' favourites on, a favourite user goes first; otherwise nickname decides.
                        If SORT_VIEW = SortType.Size Then
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                ' For example, with filter and favourites on, a favourite "zed"
                                ' sorts above a non-favourite "amy", while two non-favourites fall
                                ' back to nickname order with "amy" first.
                                If IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                    Return String.Compare(xNickName, yNickName)
                                ElseIf IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso (Not IsFavouriteUser(CStr(UserID(ytxt2)))) Then
                                    Return -1
                                ElseIf (Not IsFavouriteUser(CStr(UserID(xtxt2)))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                    Return 1
                                Else
                                    Return String.Compare(xNickName, yNickName)
                                End If
                            Else
                                Return String.Compare(xNickName, yNickName)
                            End If
                        ElseIf (SHOW_FAVOURITE_USERS AndAlso (Not ALL_USERS_TAB_SELECTED)) Then
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                If IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                    Return String.Compare(xNickName, yNickName)
                                ElseIf IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso (Not IsFavouriteUser(CStr(UserID(ytxt2)))) Then
                                    Return -1
                                ElseIf (Not IsFavouriteUser(CStr(UserID(xtxt2)))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                    Return 1
                                Else
                                    Return String.Compare(xNickName, yNickName)
                                End If
                            Else
                                Return String.Compare(xNickName, yNickName)
                            End If
                        ElseIf (xGroupID = yGroupID) Then
                            If filter AndAlso SHOW_FAVOURITE_USERS Then
                                If IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                    Return String.Compare(xNickName, yNickName)
                                ElseIf IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso (Not IsFavouriteUser(CStr(UserID(ytxt2)))) Then
                                    Return -1
                                ElseIf (Not IsFavouriteUser(CStr(UserID(xtxt2)))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                    Return 1
                                Else
                                    Return String.Compare(xNickName, yNickName)
                                End If
                            Else
                                Return String.Compare(xNickName, yNickName)
                            End If
                        Else
                            ' Users of different groups follow their groups: a favourite group's
                            ' members go first, otherwise the group ids compare as text, so
                            ' members of "A" come before members of "B".
                            If IsFavouriteGroup(xGroupID) AndAlso (Not IsFavouriteGroup(yGroupID)) Then
                                Return -1
                            ElseIf (Not IsFavouriteGroup(xGroupID)) AndAlso IsFavouriteGroup(yGroupID) Then
                                Return 1
                            Else
                                Return String.Compare(xGroupID, yGroupID)
                            End If
                        End If
                    End If
                End If

                ' Pairs not settled above are ordered by their type codes. A pair whose y type has
                ' no Case leaves the Select and reaches the shared return of 0.
                Select Case xType
                    Case "G"
                        Select Case yType
                            Case "G"
                                ' For group rows, field 0 is both the nickname and the group id,
                                ' so IsFavouriteGroup is asked with the name.
                                If (IsFavouriteGroup(xNickName) AndAlso (Not IsFavouriteGroup(yNickName))) Then
                                    Return -1
                                ElseIf ((Not IsFavouriteGroup(xNickName)) AndAlso IsFavouriteGroup(yNickName)) Then
                                    Return 1
                                Else
                                    ' When the favourite-group check cannot separate the two,
                                    ' a flag in field 7 set on only one side puts that side first.
                                    If xIsFav AndAlso (Not yIsFav) Then
                                        Return -1
                                    ElseIf yIsFav AndAlso (Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xNickName, yNickName)
                                    End If
                                End If
                            Case "C"
                                Return -1
                            Case "CU"
                                ' When x has a group order, the header goes above a "CU" row whose
                                ' user order equals its own. Otherwise the x flag, then the y
                                ' flag, then the text of the user orders decide. With no group
                                ' order, the header always goes first.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return -1
                                    ElseIf (xIsFav) Then
                                        Return -1
                                    ElseIf (yIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                Else
                                    Return -1
                                End If
                            Case "CGU"
                                Return -1
                            Case "U", "OU"
                                ' This repeats the view test from the top. Outside the
                                ' favourites-only view, a header set against an online user, or
                                ' against an offline user while offline users share the group
                                ' view, is placed by group. It goes above every user when filter
                                ' is on, above users of its own group, and above any pair that
                                ' involves the "Online Users" group.
                                If Not (SHOW_FAVOURITE_USERS AndAlso (Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED)) Then
                                    If (yType = "U") OrElse ((Not OFFLINEUSER_SEPARATEGROUP AndAlso (SORT_VIEW = SortType.Groups AndAlso (Not filter))) AndAlso (yType = "OU")) Then
                                        If filter Then
                                            Return -1
                                        Else
                                            If (xGroupID = yGroupID) Then
                                                Return -1
                                            Else
                                                If ((xGroupID = "Online Users") OrElse (yGroupID = "Online Users")) Then
                                                    Return -1
                                                Else
                                                    ' Otherwise the header lands with the other group's
                                                    ' members: the favourite group goes first, then the
                                                    ' group ids compare as text.
                                                    If IsFavouriteGroup(xGroupID) AndAlso (Not IsFavouriteGroup(yGroupID)) Then
                                                        Return -1
                                                    ElseIf (Not IsFavouriteGroup(xGroupID)) AndAlso IsFavouriteGroup(yGroupID) Then
                                                        Return 1
                                                    Else
                                                        Return String.Compare(xGroupID, yGroupID)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' Reached in the favourites-only view, or for an "OU" row when the
                                ' group-view conditions above do not hold. With a group order,
                                ' equal user orders put the header first; otherwise the x flag,
                                ' then the y flag, then the text of the orders decide.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return -1
                                    ElseIf (xIsFav) Then
                                        Return -1
                                    ElseIf (yIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                ElseIf (yType <> "OU") OrElse (Not OFFLINEUSER_SEPARATEGROUP AndAlso Not filter AndAlso SORT_VIEW <> SortType.Size) Then
                                    GoTo NNNN
                                Else
                                    Return -1
                                End If
                            Case "O"
                                Return -1
                        End Select
                    ' A "C" row sits below "G", "O", "OU" and "U" rows and above "CG", "CU" and
                    ' "CGU" rows; two "C" rows have no Case and compare as 0.
                    Case "C"
                        Select Case yType
                            Case "CG"
                                Return -1
                            Case "G"
                                Return 1
                            Case "O"
                                Return 1
                            Case "CU"
                                Return -1
                            Case "OU"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "U"
                                Return 1
                        End Select
                    Case "O"
                        ' An "O" row sits below "G" and "U" rows and above "C", "OU", "CU" and
                        ' "CGU" rows, which together with the "C" rules places "O" above "C".
                        Select Case yType
                            Case "CG"
                                Return -1
                            Case "C"
                                Return -1
                            Case "G"
                                Return 1
                            Case "OU"
                                Return -1
                            Case "CU"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "U"
                                Return 1
                        End Select
                    Case "CG"
                        Select Case yType
                            Case "CGU"
                                Return -1
                            Case "C"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "U"
                                Return 1
                        End Select
                    Case "OU"
                        Select Case yType
                            Case "OU"
                                ' When offline users form their own section (a separate group,
                                ' filter on, or Size sort), two offline users follow the
                                ' favourite-user rule from the top. The one addition is the
                                ' favourites-only view, where differing user orders are ranked by
                                ' the flag and then by order text, and equal orders by nickname.
                                If (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Size) Then
                                    If filter AndAlso SHOW_FAVOURITE_USERS Then
                                        If IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                            Return String.Compare(xNickName, yNickName)
                                        ElseIf IsFavouriteUser(CStr(UserID(xtxt2))) AndAlso (Not IsFavouriteUser(CStr(UserID(ytxt2)))) Then
                                            Return -1
                                        ElseIf (Not IsFavouriteUser(CStr(UserID(xtxt2)))) AndAlso IsFavouriteUser(CStr(UserID(ytxt2))) Then
                                            Return 1
                                        Else
                                            Return String.Compare(xNickName, yNickName)
                                        End If
                                    ElseIf (SHOW_FAVOURITE_USERS AndAlso (Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED)) Then
                                        If (xUserOrder <> yUserOrder) Then
                                            If xIsFav AndAlso Not yIsFav Then
                                                Return -1
                                            ElseIf yIsFav AndAlso Not xIsFav Then
                                                Return 1
                                            Else
                                                Return String.Compare(xUserOrder, yUserOrder)
                                            End If
                                        Else
                                            Return String.Compare(xNickName, yNickName)
                                        End If
                                    Else
                                        Return String.Compare(xNickName, yNickName)
                                    End If
                                ElseIf (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (xIsFav AndAlso Not yIsFav) Then
                                        Return -1
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        ' For example, user orders "2" and "5" with neither row
                                        ' flagged give String.Compare("2", "5") < 0, so x stays
                                        ' above y.
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                ElseIf (Not String.IsNullOrEmpty(yGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                End If
                            Case "O"
                                Return 1
                            Case "C"
                                Return -1
                            Case "CG"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "G"
                                ' An offline user against a header mirrors the header-against-user
                                ' rules from the user's side, returning 1 wherever the header went
                                ' first. Equal user orders therefore put the header above.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (Not xUserOrder.Equals(yUserOrder)) Then
                                        If yIsFav Then
                                            Return 1
                                        Else
                                            If xIsFav Then
                                                Return -1
                                            Else
                                                Return String.Compare(xUserOrder, yUserOrder)
                                            End If
                                        End If
                                    Else
                                        Return 1
                                    End If
                                Else
                                    ' In the group view, with offline users kept inside their
                                    ' groups and no filter, the offline user goes below its own
                                    ' header and otherwise follows its group's rank. In views
                                    ' other than Groups and Size the pair compares as 0; otherwise
                                    ' the header goes first.
                                    If ((Not OFFLINEUSER_SEPARATEGROUP AndAlso SORT_VIEW = SortType.Groups) AndAlso (Not filter)) Then
                                        If (xGroupID = yGroupID) Then
                                            Return 1
                                        Else
                                            If ((xGroupID = "Online Users") OrElse (yGroupID = "Online Users")) Then
                                                Return 1
                                            Else
                                                If IsFavouriteGroup(xGroupID) AndAlso (Not IsFavouriteGroup(yGroupID)) Then
                                                    Return -1
                                                ElseIf (Not IsFavouriteGroup(xGroupID)) AndAlso IsFavouriteGroup(yGroupID) Then
                                                    Return 1
                                                Else
                                                    Return String.Compare(xGroupID, yGroupID)
                                                End If
                                            End If
                                        End If
                                    ElseIf (Not OFFLINEUSER_SEPARATEGROUP AndAlso Not filter AndAlso SORT_VIEW <> SortType.Size) Then
                                        GoTo NNNN
                                    Else
                                        Return 1
                                    End If
                                End If
                            Case "CU"
                                ' With an x group order, a flagged offline user goes above a "CU"
                                ' row and an unflagged one goes below; without a group order the
                                ' offline user goes first.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If xIsFav Then
                                        Return -1
                                    Else
                                        Return 1
                                    End If
                                Else
                                    Return -1
                                End If
                            Case "U"
                                ' Offline against online user: the user orders decide when either
                                ' row has a group order. With neither set, the pair is 0 while
                                ' offline users share the list outside filter and Size sort;
                                ' otherwise the offline user goes below.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (xIsFav AndAlso Not yIsFav) Then
                                        Return -1
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                ElseIf (Not String.IsNullOrEmpty(yGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                Else
                                    If (Not OFFLINEUSER_SEPARATEGROUP AndAlso Not filter AndAlso SORT_VIEW <> SortType.Size) Then
                                        GoTo NNNN
                                    Else
                                        Return 1
                                    End If
                                End If
                        End Select
                    Case "CU"
                        ' A "CU" row sits below "O" and "C" rows and above "CG" and "CGU" rows;
                        ' two "CU" rows order by nickname.
                        Select Case yType
                            Case "CU"
                                Return String.Compare(xNickName, yNickName)
                            Case "G"
                                ' Against a header, the y group order decides: when it is set,
                                ' differing user orders put the "CU" row above and equal ones put
                                ' it below; when it is empty the "CU" row goes below.
                                If (Not String.IsNullOrEmpty(yGroupOrder)) Then
                                    If (Not xUserOrder.Equals(yUserOrder)) Then
                                        Return -1
                                    Else
                                        Return 1
                                    End If
                                Else
                                    Return 1
                                End If
                            Case "O"
                                Return 1
                            Case "C"
                                Return 1
                            Case "CG"
                                Return -1
                            Case "CGU"
                                Return -1
                            Case "U", "OU"
                                ' Against users, an x group order with differing user orders puts
                                ' the "CU" row above an unflagged user and below a flagged one; in
                                ' every other case it goes below.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) AndAlso (Not xUserOrder.Equals(yUserOrder)) Then
                                    If (yIsFav) Then
                                        Return 1
                                    Else
                                        Return -1
                                    End If
                                Else
                                    Return 1
                                End If
                        End Select
                    Case "U"
                        ' A "U" row sits above "O", "C" and "CGU" rows and below "CG" rows.
                        Select Case yType
                            Case "O"
                                Return -1
                            Case "C"
                                Return -1
                            Case "CG"
                                Return 1
                            Case "CGU"
                                Return -1
                            Case "G"
                                ' These are the same header rules as for an offline user, except
                                ' that filter on its own puts the user below the header and no
                                ' view test is applied.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (Not xUserOrder.Equals(yUserOrder)) Then
                                        If yIsFav Then
                                            Return 1
                                        Else
                                            If xIsFav Then
                                                Return -1
                                            Else
                                                Return String.Compare(xUserOrder, yUserOrder)
                                            End If
                                        End If
                                    Else
                                        Return 1
                                    End If
                                Else
                                    If filter Then
                                        Return 1
                                    ElseIf (xGroupID = yGroupID) Then
                                        Return 1
                                    ElseIf ((xGroupID = "Online Users") OrElse (yGroupID = "Online Users")) Then
                                        Return 1
                                    Else
                                        If IsFavouriteGroup(xGroupID) AndAlso (Not IsFavouriteGroup(yGroupID)) Then
                                            Return -1
                                        ElseIf (Not IsFavouriteGroup(xGroupID)) AndAlso IsFavouriteGroup(yGroupID) Then
                                            Return 1
                                        Else
                                            Return String.Compare(xGroupID, yGroupID)
                                        End If
                                    End If
                                End If
                            ' Two "U" rows reach this point only in the favourites-only view,
                            ' since the block near the top returns for them in every other view.
                            ' With neither group order set, no return is reached and the result is
                            ' 0.
                            Case "U"
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (xIsFav AndAlso Not yIsFav) Then
                                        Return -1
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                ElseIf (Not String.IsNullOrEmpty(yGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                End If
                            ' Online against offline user uses the same order rules. With no group
                            ' order, the pair is 0 while offline users share the list outside
                            ' filter and Size sort; otherwise the online user goes first.
                            Case "OU"
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (xIsFav AndAlso Not yIsFav) Then
                                        Return -1
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                ElseIf (Not String.IsNullOrEmpty(yGroupOrder)) Then
                                    If (xUserOrder.Equals(yUserOrder)) Then
                                        Return String.Compare(xNickName, yNickName)
                                    ElseIf (yIsFav AndAlso Not xIsFav) Then
                                        Return 1
                                    Else
                                        Return String.Compare(xUserOrder, yUserOrder)
                                    End If
                                Else
                                    If (Not OFFLINEUSER_SEPARATEGROUP AndAlso Not filter AndAlso SORT_VIEW <> SortType.Size) Then
                                        GoTo NNNN
                                    Else
                                        Return -1
                                    End If
                                End If
                            Case "CU"
                                ' An online user against a "CU" row follows the same flag rule as
                                ' an offline user does.
                                If (Not String.IsNullOrEmpty(xGroupOrder)) Then
                                    If xIsFav Then
                                        Return -1
                                    Else
                                        Return 1
                                    End If
                                Else
                                    Return -1
                                End If
                        End Select
                    ' "CGU" rows come after the other types listed here and are ordered among
                    ' themselves by nickname. They also come after "U" and "OU" rows.
                    Case "CGU"
                        Select Case yType
                            Case "CGU"
                                Return String.Compare(xNickName, yNickName)
                            Case "U", "OU"
                                Return 1
                            Case "G"
                                Return 1
                            Case "O"
                                Return 1
                            Case "CU"
                                Return 1
                            Case "CG"
                                Return 1
                        End Select
                End Select
            Catch ex As Exception
                ' Any exception, such as a short row indexed past its end or a y flag that CBool
                ' cannot convert, is logged, and the pair drops to NNNN and compares as 0.
                Func.LogData(ex)
            End Try
' This is the shared exit for the GoTo statements, the Catch and every pair without a Case.
' Returning 0 tells the caller the rows are equal, leaving their relative order to the sorting
' code.
NNNN:
            Return (0)
        End Function
    End Class
End Class
