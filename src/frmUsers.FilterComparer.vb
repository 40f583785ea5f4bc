Imports TortaTro.Modcommon
Imports OPENMEETINGSASPLib
Imports OM.Common
Imports OM.Common.Func
Imports OM.ChatCommands
Imports NHunspellExtender
Imports OM.Packet.PacketType
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

Partial Public Class frmUsers
    Inherits Form

#Region "TreeView Sort Methods"

    Partial Public Class CDataGridViewFilterComparer
        Implements IComparer

#Region "IComparer Members"

        ''' <summary>
        ''' Orders two rows of the contact list. A negative result puts x above y and a positive
        ''' result puts y above x. The outcome depends on the type codes of both rows and on the
        ''' shared settings SHOW_FAVOURITE_USERS, RECENT_TAB_SELECTED, ALL_USERS_TAB_SELECTED,
        ''' OFFLINEUSER_SEPARATEGROUP, SORT_VIEW and filter. These settings must stay fixed for the
        ''' length of one sort. Most mixed pairs are handled by one branch for (x, y) and a
        ''' different branch for (y, x), so a change to one of them needs its mirror checked as
        ''' well.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

            ' RetVal starts at 0, the Integer default. Each branch assigns it only as its last
            ' step, so an exception thrown while a branch is still computing leaves it at 0.
            Dim RetVal As Integer

            ' These casts sit outside the Try. An argument that is not a DataGridViewRow therefore
            ' throws straight to the caller and is not logged.
            Dim DWrow1 As DataGridViewRow = CType(x, DataGridViewRow)
            ' CType on Nothing yields Nothing without error, so a Nothing row passes both casts.
            ' It fails only later, inside the Try, when its Cells collection is read, and that
            ' pair then compares as 0 instead of raising to the caller.
            Dim DWrow2 As DataGridViewRow = CType(y, DataGridViewRow)


            ' Every cell property below is fetched for both rows on each call, before any branch
            ' is chosen, including values the chosen branch never uses. A property getter that
            ' fails on either row therefore makes the whole pair compare as 0, even for type pairs
            ' that would not need that value.
            Try

                ' Column 0 of both rows must hold an OM.Common.TextAndImageCell, since its
                ' properties carry every sort key used below. Any other cell type fails the cast,
                ' and the pair then compares as 0.
                Dim node1cell As OM.Common.TextAndImageCell = CType(DWrow1.Cells(0), OM.Common.TextAndImageCell)

                ' Tag holds a type code ("G", "U", "OU", "CU", "CGU", "O", "C" or "CG") that
                ' selects the branch below. The branches are tried from the top and the first
                ' match decides, so moving a branch changes the resulting order even if its own
                ' test is unchanged.
                Dim node1Type As String = DWrow1.Cells(0).Tag
                ' Tag is declared as Object, so assigning it to a String converts at run time. A
                ' Nothing Tag gives a Nothing string. VB's = operator treats a Nothing string like
                ' an empty one, so such a row matches none of the type codes tested below.
                Dim node2Type As String = DWrow2.Cells(0).Tag

                Dim node2cell As OM.Common.TextAndImageCell = CType(DWrow2.Cells(0), OM.Common.TextAndImageCell)

                ' GroupName is the parent key for the favourite-group lookups and for group-name
                ' ordering. CustomChatGroupName plays the same role for custom parents.
                Dim node1ParentId As String = node1cell.GroupName
                ' GroupName has three roles below. Equality decides whether two rows share a
                ' group, IsFavouriteGroup ranks unequal groups, and String.Compare orders groups
                ' that tie on favourite status. A difference in this text alone puts two rows in
                ' different groups.
                Dim node2ParentId As String = node2cell.GroupName

                Dim node1UserId As String = node1cell.UserId
                ' UserId is read only as the argument to IsFavouriteUser. Rows are never ordered
                ' by it, so two rows with the same UserId still order by rank and display text.
                Dim node2UserId As String = node2cell.UserId

                ' Rank is compared numerically, and a higher value always sorts above a lower one.
                Dim node1Rank As Long = node1cell.Rank
                ' Ranks are only compared with > and <, never subtracted, so no Long value can
                ' overflow the comparison. Equal ranks pass the decision on to the display text.
                Dim node2Rank As Long = node2cell.Rank

                Dim node1CustomParentId As String = node1cell.CustomChatGroupName
                ' CustomChatGroupName is used with Equals, <> and String.Compare. In the Equals
                ' tests the method is called on node1's value. A Nothing on node2's side makes
                ' Equals return False, so that row counts as belonging to a different custom
                ' parent.
                Dim node2CustomParentId As String = node2cell.CustomChatGroupName

                Dim node1CustomGroupId As String = node1cell.CustomGroupId
                ' Only the emptiness of CustomGroupId is tested, through Equals(""), and the value
                ' is never compared between the two rows. Several branches below apply only when
                ' it is non-empty. When it is empty, those pairs drop to later and more general
                ' branches.
                Dim node2CustomGroupId As String = node2cell.CustomGroupId

                ' IsDefaultGroup is held as text, and every If below converts it to Boolean at run
                ' time. Text such as "True" or "False" converts. Text that cannot convert throws
                ' InvalidCastException, and the pair then compares as 0. IsUsersSearch below is
                ' handled the same way.
                Dim DefGrp1 As String = node1cell.IsDefaultGroup
                ' Both flags are fetched as text for every pair, but each is converted only when a
                ' branch actually tests it. Text that cannot convert therefore blocks only those
                ' pairs whose chosen branch reaches that test.
                Dim DefGrp2 As String = node2cell.IsDefaultGroup

                Dim UserSearch1 As String = node1cell.IsUsersSearch
                ' In most user branches, a row whose IsUsersSearch converts to True goes above one
                ' whose flag is False, and this happens before rank or group are looked at. The
                ' later tests run only when both rows, or neither, carry the flag.
                Dim UserSearch2 As String = node2cell.IsUsersSearch

                ' The cell value is read as text. Most name comparisons use only the part before
                ' the first ">".
                Dim Node1 As String = DWrow1.Cells(0).Value
                ' The cell Value is converted to String at run time. In ties, the text before the
                ' first ">" acts as the display name. Only the "CGU" pair compares the whole
                ' value.
                Dim Node2 As String = DWrow2.Cells(0).Value

                '*******************************************************************'
                ' Sorting for Both Groups
                '*******************************************************************'
                If node1Type = "G" AndAlso node2Type = "G" Then
                    ' Group against group. A default group outranks any non-default group, even a
                    ' favourite one. Among groups of equal default standing, a favourite group
                    ' comes first. Groups equal on both counts order by GroupName.
                    If IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                        ' node1's group is a favourite and node2's is not. Default standing is
                        ' checked first, so the result is 1 if only node2 is default. In every
                        ' other case the favourite group goes above. Example: node1 favourite and
                        ' not default, node2 default and not favourite, gives 1.
                        If DefGrp1 AndAlso DefGrp2 = False Then
                            RetVal = -1
                        ElseIf DefGrp2 AndAlso DefGrp1 = False Then
                            RetVal = 1
                        Else
                            ' Both groups are default or neither is, so the favourite flag decides
                            ' and node1 goes above. The mirror branch below returns 1 for the
                            ' swapped pair, which keeps the same order.
                            RetVal = -1
                        End If
                    ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                        If DefGrp1 AndAlso DefGrp2 = False Then
                            RetVal = -1
                        ElseIf DefGrp2 AndAlso DefGrp1 = False Then
                            RetVal = 1
                        Else
                            RetVal = 1
                        End If
                    Else
                        ' Neither group is a favourite, or both are. Default standing then
                        ' decides, and after it the group name.
                        If DefGrp1 AndAlso DefGrp2 = False Then
                            RetVal = -1
                        ElseIf DefGrp2 AndAlso DefGrp1 = False Then
                            RetVal = 1
                        Else
                            ' String.Compare(String, String) is culture-sensitive and
                            ' case-sensitive under the current culture, so the order of
                            ' equal-standing groups can differ between UI languages.
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If
                    End If

                    '*******************************************************************'
                    ' Sorting for Both users (check search rank if search is being done)
                    '*******************************************************************'
                ElseIf (SHOW_FAVOURITE_USERS = False OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED) AndAlso ((node1Type = "U" AndAlso node2Type = "U") OrElse (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso (node1Type = "OU" AndAlso node2Type = "OU" OrElse (node1Type = "U" AndAlso node2Type = "OU" OrElse node1Type = "OU" AndAlso node2Type = "U")))) Then

                    ' The mixed "U"/"OU" case in the test above requires SortType.Groups, so
                    ' inside this Nick branch both rows are always "U".
                    If SORT_VIEW = SortType.Nick Then
                        ' The outer test has already passed, so SHOW_FAVOURITE_USERS being true
                        ' here means the recent or all-users tab is open.
                        If filter AndAlso SHOW_FAVOURITE_USERS Then
                            ' When both users are favourites, search hits lead. Then rank and name
                            ' decide inside a shared group, then favourite groups come first, then
                            ' group name. When only one user is a favourite, the ElseIf pair that
                            ' follows puts that user above the other.
                            If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) Then
                                ' Both rows are favourite users. A row whose IsUsersSearch
                                ' converts to True goes above one whose flag is False. UserSearch1
                                ' "True" with UserSearch2 "False" returns -1, and the reverse
                                ' returns 1.
                                If UserSearch1 AndAlso UserSearch2 = False Then
                                    RetVal = -1
                                ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                    RetVal = 1
                                ElseIf UserSearch1 AndAlso UserSearch2 Then
                                    ' Among two search hits, an online row comes before an offline
                                    ' one. The reversed pair reaches the final Else and returns 1,
                                    ' which gives the same order.
                                    If node1Type = "U" AndAlso node2Type = "OU" Then
                                        RetVal = -1
                                    ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                        ' Higher rank sorts first. Rank 5 against rank 3 returns
                                        ' -1, so the rank 5 row is placed above. Equal ranks fall
                                        ' back to the display name.
                                        If node1Rank > node2Rank Then
                                            RetVal = -1
                                        ElseIf node1Rank < node2Rank Then
                                            RetVal = 1
                                        Else
                                            ' Only the text before the first ">" in each cell
                                            ' value is compared. For "abc>xyz", InStr returns 4
                                            ' and Mid takes 3 characters, which gives "abc". A
                                            ' value that starts with ">" gives "". A value with no
                                            ' ">" makes InStr return 0, so Mid receives a length
                                            ' of -1 and throws ArgumentException, and the Catch
                                            ' then returns 0.
                                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                        End If
                                    ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                        If node1Rank > node2Rank Then
                                            RetVal = -1
                                        ElseIf node1Rank < node2Rank Then
                                            RetVal = 1
                                        Else
                                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                        End If
                                    Else
                                        RetVal = 1
                                    End If
                                ElseIf node1ParentId = node2ParentId Then
                                    ' Neither row is flagged, because the three tests above cover
                                    ' the cases where exactly one or both flags are set. Rows in
                                    ' the same group are ordered by rank and then by the text
                                    ' before ">".
                                    If node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                    ' The rows sit in different groups. A favourite group puts its
                                    ' row above a row from a non-favourite group.
                                    RetVal = -1
                                ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                    RetVal = 1
                                Else
                                    ' Both groups are favourites or neither is, so the group names
                                    ' decide. String.Compare may return any negative or positive
                                    ' number, not only -1 or 1, and only its sign matters to the
                                    ' sort. "Alpha" against "Beta" gives a negative value, so the
                                    ' "Alpha" row goes first.
                                    RetVal = String.Compare(node1ParentId, node2ParentId)
                                End If
                            ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                ' Exactly one row is a favourite user. That user goes above the
                                ' other regardless of search flag, rank or group, because this
                                ' test comes before all of them.
                                RetVal = -1
                            ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                RetVal = 1
                            ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                                ' From here on neither user is a favourite, since the both and
                                ' exactly-one cases were handled above. Among non-favourites the
                                ' search flag is the first key.
                                RetVal = -1
                            ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                RetVal = 1
                            ElseIf UserSearch1 AndAlso UserSearch2 Then
                                ' Neither user is a favourite and both are flagged. An online row
                                ' goes above an offline one, and after that rank and display text
                                ' decide, with no group key.
                                If node1Type = "U" AndAlso node2Type = "OU" Then
                                    RetVal = -1
                                ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                    If node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                    If node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                Else
                                    RetVal = 1
                                End If
                            ElseIf node1ParentId = node2ParentId Then
                                ' Neither user is a favourite and neither is flagged. Within one
                                ' group, rank and then display text decide. Different groups order
                                ' by favourite group and then by name.
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                            ' Either filter is off or favourites are hidden, so favourite users
                            ' get no lead on this path. The search flag is the first key.
                            RetVal = -1
                        ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                            RetVal = 1
                        ElseIf UserSearch1 AndAlso UserSearch2 Then
                            If node1Type = "U" AndAlso node2Type = "OU" Then
                                RetVal = -1
                            ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                ' Here favourite status only breaks a tie between two flagged
                                ' rows. On the filtered path above, it is tested before the search
                                ' flag, so the same pair can order differently when filter
                                ' changes.
                                If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                    RetVal = -1
                                ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                    RetVal = 1
                                ElseIf node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                    RetVal = -1
                                ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                    RetVal = 1
                                ElseIf node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            Else
                                RetVal = 1
                            End If
                        ElseIf node1ParentId = node2ParentId Then
                            ' Neither row is flagged. Rows in the same group go by rank and then
                            ' display text, and favourite status is not consulted anywhere on this
                            ' unflagged path.
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            ' The rows are in different groups. A favourite group comes first, and
                            ' otherwise the GroupName text decides.
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If

                    ElseIf SHOW_FAVOURITE_USERS AndAlso ALL_USERS_TAB_SELECTED = False Then
                        ' This point is reached with SORT_VIEW not Nick, favourites shown and the
                        ' all-users tab not selected, so the outer test requires
                        ' RECENT_TAB_SELECTED. SHOW_FAVOURITE_USERS is already true here, so this
                        ' test reduces to filter.
                        If filter AndAlso SHOW_FAVOURITE_USERS Then
                            ' filter is true on this path, and the outer test admits "OU" rows
                            ' only when filter is false. Both rows here are therefore "U".
                            If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) Then
                                If UserSearch1 AndAlso UserSearch2 = False Then
                                    RetVal = -1
                                ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                    RetVal = 1
                                ElseIf UserSearch1 AndAlso UserSearch2 Then
                                    If node1Type = "U" AndAlso node2Type = "OU" Then
                                        RetVal = -1
                                    ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                        If node1Rank > node2Rank Then
                                            RetVal = -1
                                        ElseIf node1Rank < node2Rank Then
                                            RetVal = 1
                                        Else
                                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                        End If
                                    ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                        If node1Rank > node2Rank Then
                                            RetVal = -1
                                        ElseIf node1Rank < node2Rank Then
                                            RetVal = 1
                                        Else
                                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                        End If
                                    Else
                                        RetVal = 1
                                    End If
                                ElseIf node1ParentId = node2ParentId Then
                                    If node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                    RetVal = -1
                                ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(node1ParentId, node2ParentId)
                                End If
                            ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                ' Exactly one row is a favourite user, and that user goes above
                                ' the other before search flags or groups are checked.
                                RetVal = -1
                            ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                RetVal = 1
                            ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                                ' Neither user is a favourite. The search flag leads, and then the
                                ' same group, rank and name ordering applies as for two
                                ' favourites.
                                RetVal = -1
                            ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                RetVal = 1
                            ElseIf UserSearch1 AndAlso UserSearch2 Then
                                If node1Type = "U" AndAlso node2Type = "OU" Then
                                    RetVal = -1
                                ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                    If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                        RetVal = -1
                                    ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                        RetVal = 1
                                    ElseIf node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                    If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                        RetVal = -1
                                    ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                        RetVal = 1
                                    ElseIf node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                Else
                                    RetVal = 1
                                End If
                            ElseIf node1ParentId = node2ParentId Then
                                ' Neither user is a favourite or flagged, and both are in one
                                ' group. Rank 8 against rank 8 falls to the display text, so
                                ' "abc>1" against "abd>2" compares "abc" with "abd" and gives a
                                ' negative value.
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                            ' filter is false on this path. The outer test may therefore have
                            ' admitted "OU" rows, when offline users are not a separate group and
                            ' SORT_VIEW is Groups. Favourite users get no lead here.
                            RetVal = -1
                        ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                            RetVal = 1
                        ElseIf UserSearch1 AndAlso UserSearch2 Then
                            ' Both rows are flagged. An online row goes above an offline one, so
                            ' "U" against "OU" returns -1, and the reversed pair returns 1 through
                            ' the final Else.
                            If node1Type = "U" AndAlso node2Type = "OU" Then
                                RetVal = -1
                            ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            Else
                                RetVal = 1
                            End If
                        ElseIf node1ParentId = node2ParentId Then
                            ' Neither row is flagged and both share a group, so rank comes first.
                            ' Rank 2 against rank 7 returns 1, which puts the rank 7 row above.
                            ' Equal ranks compare display text.
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If

                    ElseIf node1ParentId = node2ParentId Then
                        ' This point is reached with SORT_VIEW not Nick, favourites hidden or the
                        ' all-users tab selected, and both rows having the same GroupName. The
                        ' test is true only when both settings are on, which here means the
                        ' all-users tab with a filter.
                        If filter AndAlso SHOW_FAVOURITE_USERS Then
                            If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) Then
                                If UserSearch1 AndAlso UserSearch2 = False Then
                                    RetVal = -1
                                ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                    RetVal = 1
                                ElseIf UserSearch1 AndAlso UserSearch2 Then
                                    If node1Type = "U" AndAlso node2Type = "OU" Then
                                        RetVal = -1
                                    ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                        If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                            RetVal = -1
                                        ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                            RetVal = 1
                                        ElseIf node1Rank > node2Rank Then
                                            RetVal = -1
                                        ElseIf node1Rank < node2Rank Then
                                            RetVal = 1
                                        Else
                                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                        End If
                                    ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                        If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                            RetVal = -1
                                        ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                            RetVal = 1
                                        ElseIf node1Rank > node2Rank Then
                                            RetVal = -1
                                        ElseIf node1Rank < node2Rank Then
                                            RetVal = 1
                                        Else
                                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                        End If
                                    Else
                                        RetVal = 1
                                    End If
                                ElseIf node1ParentId = node2ParentId Then
                                    ' Both rows share a GroupName on this path, so this test
                                    ' always holds. Unflagged favourites are therefore ordered by
                                    ' rank and then by display text.
                                    If node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                    RetVal = -1
                                ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(node1ParentId, node2ParentId)
                                End If
                            ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                ' Exactly one favourite user goes above the other, ahead of any
                                ' search flag.
                                RetVal = -1
                            ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                RetVal = 1
                            ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                                RetVal = -1
                            ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                RetVal = 1
                            ElseIf UserSearch1 AndAlso UserSearch2 Then
                                If node1Type = "U" AndAlso node2Type = "OU" Then
                                    RetVal = -1
                                ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                    If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                        RetVal = -1
                                    ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                        RetVal = 1
                                    ElseIf node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                    If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                        RetVal = -1
                                    ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                        RetVal = 1
                                    ElseIf node1Rank > node2Rank Then
                                        RetVal = -1
                                    ElseIf node1Rank < node2Rank Then
                                        RetVal = 1
                                    Else
                                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                    End If
                                Else
                                    RetVal = 1
                                End If
                            ElseIf node1ParentId = node2ParentId Then
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                            ' Either filter is off or favourites are hidden. The search flag
                            ' leads. For two flagged rows, online comes before offline, and rank
                            ' comes before name.
                            RetVal = -1
                        ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                            RetVal = 1
                        ElseIf UserSearch1 AndAlso UserSearch2 Then
                            If node1Type = "U" AndAlso node2Type = "OU" Then
                                RetVal = -1
                            ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            Else
                                RetVal = 1
                            End If
                        ElseIf node1ParentId = node2ParentId Then
                            ' Neither row is flagged. The GroupNames are equal on this path, so
                            ' rank and display text decide.
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If

                    Else
                        ' SORT_VIEW is not Nick, favourites are hidden or the all-users tab is
                        ' selected, and the GroupNames differ. Unflagged pairs therefore go by
                        ' favourite group and then GroupName text, and rank never applies to them.
                        If UserSearch1 AndAlso UserSearch2 = False Then
                            RetVal = -1
                        ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                            RetVal = 1
                        ElseIf UserSearch1 AndAlso UserSearch2 Then
                            If node1Type = "U" AndAlso node2Type = "OU" Then
                                RetVal = -1
                            ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                                ' Both rows are flagged and online. A favourite user leads, then
                                ' the higher rank, then the display text. Favourite status
                                ' outranks rank: a favourite of rank 1 goes above a non-favourite
                                ' of rank 9.
                                If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                    RetVal = -1
                                ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                    RetVal = 1
                                ElseIf node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf node1Type = "OU" AndAlso node2Type = "OU" Then
                                If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                                    RetVal = -1
                                ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                                    RetVal = 1
                                ElseIf node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            Else
                                RetVal = 1
                            End If
                        ElseIf node1ParentId = node2ParentId Then
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If
                    End If

                    '*******************************************************************'
                    ' Sorting for Both Offline users
                    '*******************************************************************'
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Nick) AndAlso node1Type = "OU" AndAlso node2Type = "OU" Then
                    ' With a filter and favourites shown, favourite users lead. Between two
                    ' favourites, search hits lead, then rank and name within a group, then
                    ' favourite group and group name.
                    If filter AndAlso SHOW_FAVOURITE_USERS Then
                        ' For two "OU" rows, this test is true exactly when the offline part of
                        ' the user branch above is false, so the two branches never compete for
                        ' the same pair. Both can still fail when favourites are shown on another
                        ' tab, in grouped view, with filter off and offline users not separated.
                        ' The pair then moves on to later branches.
                        If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) Then
                            ' Both rows are favourites. The search flag leads, then rank and
                            ' display text inside a shared group, then favourite group and
                            ' GroupName. Online state plays no part, since both rows are offline.
                            If UserSearch1 AndAlso UserSearch2 = False Then
                                RetVal = -1
                            ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                                RetVal = 1
                            ElseIf node1ParentId = node2ParentId Then
                                If node1Rank > node2Rank Then
                                    RetVal = -1
                                ElseIf node1Rank < node2Rank Then
                                    RetVal = 1
                                Else
                                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                                End If
                            ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                            ' Exactly one row is a favourite user, and it goes above the other
                            ' before any search flag is checked.
                            RetVal = -1
                        ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                            RetVal = 1
                        ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                            RetVal = -1
                        ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                            RetVal = 1
                        ElseIf node1ParentId = node2ParentId Then
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If
                    ElseIf SHOW_FAVOURITE_USERS AndAlso RECENT_TAB_SELECTED = False AndAlso ALL_USERS_TAB_SELECTED = False Then
                        ' SHOW_FAVOURITE_USERS is true and the test above failed, so filter is
                        ' false here. Rows under different custom parents are separated first. A
                        ' row whose IsDefaultGroup converts to True leads, with node1 checked
                        ' first, and otherwise the CustomChatGroupName text decides.
                        If node1CustomParentId <> node2CustomParentId Then
                            If DefGrp1 Then
                                RetVal = -1
                            ElseIf DefGrp2 Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1CustomParentId, node2CustomParentId)
                            End If
                        ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                            ' Both rows are under the same custom parent. The search flag comes
                            ' first, then favourite user, then rank and name within one group,
                            ' then favourite group and GroupName.
                            RetVal = -1
                        ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                            RetVal = 1
                        ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                            RetVal = 1
                        ElseIf node1ParentId = node2ParentId Then
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If
                    ElseIf UserSearch1 AndAlso UserSearch2 = False Then
                        ' Favourites are hidden, or the recent or all-users tab is selected. The
                        ' search flag leads and favourite users come next, both before any group
                        ' test.
                        RetVal = -1
                    ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                        RetVal = 1
                    ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                        RetVal = -1
                    ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                        RetVal = 1
                    ElseIf node1ParentId <> node2ParentId Then
                        ' The rows are in different groups. A favourite group comes first, and
                        ' otherwise the GroupName text decides. Rank and display text apply only
                        ' to two rows of the same group, in the steps that follow.
                        If IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If
                    ElseIf node1Rank > node2Rank Then
                        ' The rows share a group and have the same search and favourite standing.
                        ' Rank 4 against rank 4 falls through to the display-text compare.
                        RetVal = -1
                    ElseIf node1Rank < node2Rank Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                    End If

                    '*******************************************************************'
                    ' Sorting for Group followed by Online Users
                    '*******************************************************************'
                ElseIf (SHOW_FAVOURITE_USERS = False OrElse RECENT_TAB_SELECTED OrElse ALL_USERS_TAB_SELECTED) AndAlso ((node1Type = "G" AndAlso node2Type = "U") OrElse (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso node1Type = "G" AndAlso node2Type = "OU")) Then
                    ' The offline part of the outer test needs filter to be false. With filter on,
                    ' the pair is therefore always "G" then "U", and the group goes above with -1.
                    If filter Then
                        RetVal = -1
                    ElseIf node1ParentId = node2ParentId Then
                        ' The header and the user share a GroupName. A default header leads.
                        ' Otherwise a user flagged by IsUsersSearch is lifted above its own header
                        ' (1), and an unflagged user stays below it (-1 from the final Else).
                        If DefGrp1 Then
                            RetVal = -1
                        ElseIf UserSearch2 Then
                            RetVal = 1
                        ElseIf node1ParentId <> node2ParentId Then
                            If IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        Else
                            RetVal = -1
                        End If
                    ElseIf node1ParentId = "Online Users" OrElse node2ParentId = "Online Users" Then
                        ' One GroupName is the literal "Online Users", and the two names differ
                        ' here. A default header leads, and otherwise the rows order by favourite
                        ' group and then GroupName text.
                        If DefGrp1 Then
                            RetVal = -1
                        ElseIf node1ParentId <> node2ParentId Then
                            If IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        ElseIf node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = -1
                        End If
                    ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                        ' The header's group is a favourite and the user's is not. After the
                        ' default test, the names are compared as text rather than by favourite
                        ' status, since they differ on this path. Header "Zeta" against a user in
                        ' "Alpha" gives a positive value, so the user row goes above.
                        If DefGrp1 Then
                            RetVal = -1
                        ElseIf node1ParentId <> node2ParentId Then
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        ElseIf node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = -1
                        End If
                    ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                        ' The user's group is a favourite and the header's is not. Unless the
                        ' header is default, the user row goes above, because the names differ and
                        ' the next test returns 1.
                        If DefGrp1 Then
                            RetVal = -1
                        ElseIf node1ParentId <> node2ParentId Then
                            RetVal = 1
                        ElseIf node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = -1
                        End If
                    ElseIf DefGrp1 Then
                        ' Both groups are favourites or neither is. A default header leads, and
                        ' otherwise the GroupName text decides.
                        RetVal = -1
                    ElseIf node1ParentId <> node2ParentId Then
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    ElseIf node1Rank > node2Rank Then
                        RetVal = -1
                    ElseIf node1Rank < node2Rank Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If

                    '*******************************************************************'
                    ' Sorting for Both Custom parent groups
                    '*******************************************************************'
                ElseIf node1Type = "CU" AndAlso node2Type = "CU" Then
                    ' Two "CU" rows order only by the text before ">". No rank, flag or group key
                    ' is used.
                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))

                    '*******************************************************************'
                    ' Sorting for Both Custom user groups
                    '*******************************************************************'
                ElseIf node1Type = "CGU" AndAlso node2Type = "CGU" Then
                    ' Two "CGU" rows compare the whole cell value. This is the one name comparison
                    ' that does not need a ">" and cannot fail when it is absent.
                    RetVal = String.Compare(Node1, Node2)

                ElseIf node1Type = "G" AndAlso node2Type = "O" Then
                    ' A group goes above an "O" row unless the "O" row alone is default. The
                    ' mirror case, "O" against "G", comes further down and gives the same order
                    ' for every combination of the two flags.
                    If DefGrp2 AndAlso DefGrp1 = False Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If

                    '*******************************************************************'
                    ' Sorting for Group and Custom parent
                    '*******************************************************************'
                ElseIf node1Type = "G" AndAlso node2Type = "CGU" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' The group row's CustomGroupId must be non-empty, and both rows must share a
                    ' CustomChatGroupName. The group then goes above. When either condition fails,
                    ' the pair falls to the general "G" against "CGU" branch further down, which
                    ' also returns -1.
                    RetVal = -1
                ElseIf node1Type = "G" AndAlso node2Type = "CU" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' The same rule applies to a "CU" row: inside one custom parent, the group
                    ' heads it.
                    RetVal = -1
                ElseIf node1Type = "G" AndAlso node2Type = "CU" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) = False Then
                    ' The custom parents differ. A default group leads, and otherwise the custom
                    ' parent names decide, so parent "A" against parent "B" puts the group row
                    ' first.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = String.Compare(node1CustomParentId, node2CustomParentId)
                    End If

                    '*******************************************************************'
                    ' Sorting for Both Users
                    '*******************************************************************'
                ElseIf node1Type = "U" AndAlso node2Type = "U" Then
                    ' Two "U" rows reach this point only when the user branch above failed for
                    ' them. For this pair that means favourites are shown and neither the recent
                    ' nor the all-users tab is selected. The order is search flag, then favourite
                    ' user, then rank and name inside one group.
                    If UserSearch1 AndAlso UserSearch2 = False Then
                        RetVal = -1
                    ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                        RetVal = 1
                    ElseIf IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                        RetVal = -1
                    ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                        RetVal = 1
                    ElseIf node1ParentId = node2ParentId Then
                        ' The rows are in the same group, so rank and then display text decide.
                        ' Rank 10 against rank 2 returns -1.
                        If node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                        End If
                    Else
                        ' Different groups go by GroupName text alone. Favourite groups get no
                        ' lead in this branch.
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If

                ElseIf node1Type = "G" AndAlso node2Type = "CU" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    RetVal = -1

                    '*******************************************************************'
                    ' Sorting for Group and People
                    '*******************************************************************'
                ElseIf node1Type = "G" AndAlso (node2Type = "OU" OrElse node2Type = "U") AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' A group row with a non-empty CustomGroupId heads any user row, online or
                    ' offline, that shares its CustomChatGroupName.
                    RetVal = -1
                ElseIf node1Type = "G" AndAlso (node2Type = "OU" OrElse node2Type = "U") AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) = False Then
                    ' The custom parents differ. A default group leads, and otherwise the custom
                    ' parent names decide.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = String.Compare(node1CustomParentId, node2CustomParentId)
                    End If

                    '*******************************************************************'
                    ' Sorting for Custom parent and Group
                    '*******************************************************************'
                ElseIf node1Type = "CU" AndAlso node2Type = "G" AndAlso node2CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) = False Then
                    ' A "CU" row from another custom parent goes above a group row whose
                    ' CustomGroupId is non-empty.
                    RetVal = -1
                ElseIf node1Type = "CU" AndAlso node2Type = "G" AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' Within one custom parent, the "CU" row goes above the group header unless
                    ' the header is a default group.
                    If DefGrp2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If

                    '*******************************************************************'
                    ' Sorting for Group followed by Online Users
                    '*******************************************************************'
                ElseIf node1Type = "G" AndAlso node2Type = "U" Then
                    ' A "G" then "U" pair reaches this point when favourites are shown on a tab
                    ' other than recent or all users and the group's CustomGroupId is empty. The
                    ' two branches above catch every case with a non-empty value.
                    If DefGrp1 Then
                        RetVal = -1
                    ElseIf UserSearch2 Then
                        ' A non-default header gives way to a user flagged by IsUsersSearch.
                        ' Otherwise the header goes above members of its own group, and favourite
                        ' groups come first.
                        RetVal = 1
                    ElseIf node1ParentId = node2ParentId Then
                        RetVal = -1
                    ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                        RetVal = -1
                    ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If

                    '*******************************************************************'
                    ' Sorting for People and Group
                    '*******************************************************************'
                ElseIf (node1Type = "OU" OrElse node1Type = "U") AndAlso node2Type = "G" AndAlso node2CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) = False Then
                    ' DefGrp1 belongs to the person row here. If it converts to True the person
                    ' goes above the group, and otherwise the custom parent names decide.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = String.Compare(node1CustomParentId, node2CustomParentId)
                    End If
                ElseIf (node1Type = "OU" OrElse node1Type = "U") AndAlso node2Type = "G" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' Unlike the test above, this one checks node1's CustomGroupId. A person who
                    ' shares a custom parent with a group row goes below that group.
                    RetVal = 1

                ElseIf node1Type = "CU" AndAlso node2Type = "CU" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))

                    '*******************************************************************'
                    ' Sorting for Custom user and People
                    '*******************************************************************'
                ElseIf node1Type = "CU" AndAlso (node2Type = "OU" OrElse node2Type = "U") AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' A user flagged by IsUsersSearch goes above the "CU" row, and otherwise the
                    ' "CU" row leads.
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "CU" AndAlso (node2Type = "OU" OrElse node2Type = "U") AndAlso node1CustomParentId.Equals(node2CustomParentId) = False Then
                    ' Different custom parents give the same result as the same-parent case above,
                    ' so for this pair only the search flag matters.
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf (node1Type = "OU" OrElse node1Type = "U") AndAlso node2Type = "CU" AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' A person row with a non-empty CustomGroupId that shares a custom parent with
                    ' a "CU" row goes above it only if its IsDefaultGroup converts to True.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If

                    '*******************************************************************'
                    ' Sorting for People in the same Custom parent
                    '*******************************************************************'
                ElseIf (node1Type = "U" OrElse node1Type = "OU") AndAlso (node2Type = "OU" OrElse node2Type = "U") AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) Then
                    ' Two people sit under one custom parent, and node1's CustomGroupId is
                    ' non-empty. The search flag comes first, and then, within one group,
                    ' favourite user, rank and display text.
                    If UserSearch1 AndAlso UserSearch2 = False Then
                        RetVal = -1
                    ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                        RetVal = 1
                    ElseIf node1ParentId = node2ParentId Then
                        If IsFavouriteUser(node1UserId) AndAlso IsFavouriteUser(node2UserId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteUser(node1UserId) = False AndAlso IsFavouriteUser(node2UserId) Then
                            RetVal = 1
                        ElseIf node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                        End If
                    Else
                        ' Different groups within the custom parent go by GroupName text only.
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If
                ElseIf (node1Type = "U" OrElse node1Type = "OU") AndAlso (node2Type = "OU" OrElse node2Type = "U") AndAlso node1CustomGroupId.Equals("") = False AndAlso node1CustomParentId.Equals(node2CustomParentId) = False Then
                    ' The custom parents differ. If node1's IsDefaultGroup converts to True it
                    ' leads, and otherwise the custom parent names decide.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = String.Compare(node1CustomParentId, node2CustomParentId)
                    End If

                    '***********************************************************************
                    ' Sorting for Group and Search Group
                    '***********************************************************************
                ElseIf node1Type = "G" AndAlso node2Type = "CG" Then
                    ' A group header precedes a "CG" row only when the header is a default group.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "C" AndAlso node2Type = "CG" Then
                    ' A "C" row always goes above a "CG" row. The mirror case returns 1 further
                    ' down.
                    RetVal = -1
                ElseIf node1Type = "O" AndAlso node2Type = "CG" Then
                    ' An "O" row goes above "CG", "C", "OU", "CU" and "CGU" rows in the branches
                    ' around here. Against "U", the user's search flag decides, and against "G",
                    ' the default flags decide.
                    RetVal = -1
                ElseIf node1Type = "O" AndAlso node2Type = "C" Then
                    RetVal = -1
                ElseIf node1Type = "O" AndAlso node2Type = "G" Then
                    ' node1Type is already "O" here. The "O" row goes above the group only when it
                    ' alone is flagged default, and below it in every other case.
                    If DefGrp1 AndAlso DefGrp2 Then
                        If node1Type = "O" Then
                            RetVal = 1
                        Else
                            RetVal = -1
                        End If
                    ElseIf DefGrp1 Then
                        RetVal = -1
                    ElseIf DefGrp2 Then
                        RetVal = 1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "C" AndAlso node2Type = "G" Then
                    If DefGrp2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "C" AndAlso node2Type = "O" Then
                    ' This mirrors "O" against "C": the "O" row goes above.
                    RetVal = 1
                ElseIf node1Type = "O" AndAlso node2Type = "OU" Then
                    RetVal = -1
                ElseIf node1Type = "O" AndAlso node2Type = "CU" Then
                    RetVal = -1
                ElseIf node1Type = "C" AndAlso node2Type = "CU" Then
                    ' A "C" row goes above a "CU" row. The mirror, "CU" against "C", returns 1
                    ' further down.
                    RetVal = -1
                ElseIf node1Type = "O" AndAlso node2Type = "CGU" Then
                    RetVal = -1
                ElseIf node1Type = "CG" AndAlso node2Type = "CGU" Then
                    ' A "CG" row goes above a "CGU" row. The mirror, "CGU" against "CG", returns 1
                    ' further down.
                    RetVal = -1
                ElseIf node1Type = "CG" AndAlso node2Type = "OU" Then
                    ' A "CG" row stays above an offline user unless that user is a search hit.
                    If UserSearch2 = False Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "C" AndAlso node2Type = "OU" Then
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "OU" AndAlso node2Type = "O" Then
                    ' This mirrors "O" against "OU" above: the "O" row goes first.
                    RetVal = 1
                ElseIf node1Type = "G" AndAlso node2Type = "CU" Then
                    ' A "G" against "CU" pair reaches this point when the group's CustomGroupId is
                    ' empty, because every non-empty case was caught above. A default group goes
                    ' first, and otherwise the "CU" row does.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "G" AndAlso node2Type = "CGU" Then
                    ' Any "G" against "CGU" pair not caught above also puts the group first, so
                    ' the group leads whatever its CustomGroupId.
                    RetVal = -1
                ElseIf node1Type = "CU" AndAlso node2Type = "G" Then
                    ' This point is reached only when the custom parents differ and the group's
                    ' CustomGroupId is empty, and then the group goes above.
                    RetVal = 1
                ElseIf node1Type = "CGU" AndAlso node2Type = "G" Then
                    ' This mirrors "G" against "CGU": the group goes above.
                    RetVal = 1
                ElseIf node1Type = "CG" AndAlso node2Type = "CG" Then
                    ' An empty CustomChatGroupName sorts first. "" against "x" returns -1 and "x"
                    ' against "" returns 1. Two non-empty names, or two empty ones, compare as
                    ' text, and the empty pair gives 0.
                    If node1CustomParentId.Equals("") AndAlso node2CustomParentId.Equals("") = False Then
                        RetVal = -1
                    ElseIf node2CustomParentId.Equals("") AndAlso node1CustomParentId.Equals("") = False Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(node1CustomParentId, node2CustomParentId)
                    End If
                ElseIf node1Type = "CGU" AndAlso node2Type = "O" Then
                    ' An "O" row goes above a "CGU" row. Returning 1 here matches the -1 that "O"
                    ' against "CGU" returns above.
                    RetVal = 1
                ElseIf node1Type = "CU" AndAlso node2Type = "O" Then
                    RetVal = 1
                ElseIf node1Type = "CU" AndAlso node2Type = "C" Then
                    RetVal = 1
                ElseIf node1Type = "CU" AndAlso node2Type = "CG" Then
                    ' A "CU" row goes above "CG" and "CGU" rows. The mirrors, "CG" against "CU"
                    ' and "CGU" against "CU", return 1.
                    RetVal = -1
                ElseIf node1Type = "CU" AndAlso node2Type = "CGU" Then
                    RetVal = -1
                ElseIf node1Type = "C" AndAlso node2Type = "CG" Then
                    RetVal = -1
                ElseIf node1Type = "CG" AndAlso node2Type = "C" Then
                    ' This mirrors "C" against "CG": the "C" row goes above.
                    RetVal = 1
                ElseIf node1Type = "CG" AndAlso node2Type = "CU" Then
                    RetVal = 1
                ElseIf node1Type = "CGU" AndAlso node2Type = "CU" Then
                    RetVal = 1
                ElseIf node1Type = "CGU" AndAlso node2Type = "CG" Then
                    RetVal = 1
                ElseIf node1Type = "OU" AndAlso node2Type = "C" Then
                    ' A person row placed against "C", "CG", "CGU" or "O" goes first only when it
                    ' is a search hit. The same test recurs in the branches below.
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "OU" AndAlso node2Type = "CG" Then
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "U" AndAlso node2Type = "O" Then
                    ' A "U" row goes above an "O" row only when it is flagged. The mirror, "O"
                    ' against "U", further down lifts a flagged user in the same way.
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Nick) AndAlso node1Type = "OU" AndAlso node2Type = "G" Then
                    ' An offline user meets a group while offline users form their own group, a
                    ' filter is on, or SORT_VIEW is Nick. A default group always leads, and
                    ' otherwise a flagged user goes first.
                    If DefGrp2 Then
                        RetVal = 1
                    ElseIf UserSearch1 Then
                        ' The rows are in different groups. A favourite group comes first, and
                        ' otherwise the GroupName text decides.
                        RetVal = -1
                    ElseIf node1ParentId <> node2ParentId Then
                        If IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                            RetVal = -1
                        ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        End If
                    Else
                        ' The rows share a group and the user is not flagged, so the header goes
                        ' above its own offline user.
                        RetVal = 1
                    End If
                ElseIf node1Type = "U" AndAlso node2Type = "C" Then
                    ' A "U" row goes above a "C" row only when it is flagged by IsUsersSearch.
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "CGU" AndAlso node2Type = "C" Then
                    ' This mirrors "C" against "CGU" further down, which returns -1: the "C" row
                    ' goes above.
                    RetVal = 1
                ElseIf node1Type = "CG" AndAlso node2Type = "G" Then
                    ' A default group goes above a "CG" row, and otherwise the "CG" row leads.
                    ' This matches "G" against "CG" above.
                    If DefGrp2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "U" AndAlso node2Type = "CG" Then
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "U" AndAlso node2Type = "CGU" Then
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "O" AndAlso node2Type = "U" Then
                    ' This mirrors "U" against "O". A flagged user goes above the "O" row, and
                    ' otherwise the "O" row leads.
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "OU" AndAlso node2Type = "CGU" Then
                    ' An offline user goes above a "CGU" row only when it is flagged. The mirror
                    ' just below lifts the user on the same flag.
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "CGU" AndAlso (node2Type = "OU" OrElse node2Type = "U") Then
                    ' This mirrors "U" or "OU" against "CGU". The flag on node2, the user,
                    ' decides.
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "C" AndAlso node2Type = "CGU" Then
                    RetVal = -1
                ElseIf node1Type = "C" AndAlso node2Type = "U" Then
                    ' This mirrors "U" against "C". A flagged user is lifted above the "C" row,
                    ' and otherwise the "C" row leads.
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If
                ElseIf node1Type = "CG" AndAlso node2Type = "U" Then
                    ' This mirrors "U" against "CG". A flagged user is lifted above the "CG" row,
                    ' and otherwise the "CG" row leads.
                    If UserSearch2 Then
                        RetVal = 1
                    Else
                        RetVal = -1
                    End If

                    '***********************************************************************
                    ' Sorting for Online User and Group
                    '***********************************************************************
                ElseIf (node1Type = "U" AndAlso node2Type = "G") OrElse (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups AndAlso filter = False AndAlso node1Type = "OU" AndAlso node2Type = "G") Then
                    ' With filter on, the offline part of this test is false, so the pair is "U"
                    ' then "G" and the group goes above.
                    If filter Then
                        RetVal = 1
                    ElseIf node1ParentId = node2ParentId Then
                        ' A user whose GroupName matches the group's goes below that group's
                        ' header.
                        RetVal = 1
                    ElseIf node1ParentId = "Online Users" OrElse node2ParentId = "Online Users" Then
                        ' One GroupName is the literal "Online Users". A default group goes above,
                        ' and otherwise the user row goes first.
                        If DefGrp2 Then
                            RetVal = 1
                        Else
                            RetVal = -1
                        End If
                    ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                        ' Otherwise a favourite group comes first, then the GroupName text. A user
                        ' in "Alpha" against group "Beta", neither a favourite, gives a negative
                        ' value, so the user goes above.
                        RetVal = -1
                    ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If

                    '***********************************************************************
                    ' Sorting for Group and Offline users
                    '***********************************************************************
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Nick) AndAlso node1Type = "G" AndAlso node2Type = "OU" Then
                    ' A group meets an offline user under the same three settings as the offline
                    ' branch above. A default header leads, a flagged user is lifted above a
                    ' non-default header, and then the header leads its own group.
                    If DefGrp1 Then
                        RetVal = -1
                    ElseIf UserSearch2 Then
                        RetVal = 1
                    ElseIf node1ParentId = node2ParentId Then
                        ' The rows are in different groups. A favourite group comes first, and
                        ' otherwise the GroupName text decides.
                        RetVal = -1
                    ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                        RetVal = -1
                    ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If

                ElseIf node1Type = "G" AndAlso node2Type = "C" Then
                    ' A default group goes above a "C" row, and otherwise the "C" row leads. The
                    ' earlier "C" against "G" branch applies the same rule from the other side.
                    If DefGrp1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If

                    '***********************************************************************
                    ' Sorting for Offline User and Group
                    '***********************************************************************
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Nick) AndAlso node1Type = "OU" AndAlso node2Type = "G" Then
                    If DefGrp2 Then
                        RetVal = 1
                    ElseIf UserSearch1 Then
                        RetVal = -1
                    ElseIf node1ParentId = node2ParentId Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If

                ElseIf node1Type = "C" AndAlso node2Type = "G" Then
                    RetVal = 1

                    '***********************************************************************
                    ' Sorting for Online User and Offline User
                    '***********************************************************************
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Nick) AndAlso node1Type = "U" AndAlso node2Type = "OU" Then
                    ' A flagged row goes above an unflagged one whatever its online state, so a
                    ' flagged offline user can lead an unflagged online one.
                    If UserSearch1 AndAlso UserSearch2 = False Then
                        RetVal = -1
                    ElseIf UserSearch2 AndAlso UserSearch1 = False Then
                        RetVal = 1
                    ElseIf UserSearch1 = False AndAlso UserSearch2 = False Then
                        ' Neither row is a search hit. Favourite group comes first, then group
                        ' name, and inside one group rank and then name decide.
                        If node1ParentId <> node2ParentId Then
                            If IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                                RetVal = -1
                            ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            End If
                        ElseIf node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                        End If
                    ElseIf node1ParentId <> node2ParentId Then
                        ' Here node1Type is "U" and node2Type is "OU", so this resolves to -1. Of
                        ' two search hits in different groups, the online one precedes the offline
                        ' one.
                        If node1Type = "U" AndAlso node2Type = "U" OrElse node1Type = "OU" AndAlso node2Type = "OU" Then
                            RetVal = String.Compare(node1ParentId, node2ParentId)
                        ElseIf node1Type = "U" AndAlso node2Type = "OU" Then
                            RetVal = -1
                        ElseIf node1Type = "OU" AndAlso node2Type = "U" Then
                            RetVal = 1
                        End If
                    Else
                        ' Two search hits in the same group order by rank and then display name.
                        If node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                        End If
                    End If

                    '***********************************************************************
                    ' Sorting for People and Custom User
                    '***********************************************************************
                ElseIf node1Type = "U" AndAlso node2Type = "CU" Then
                    ' A "U" row goes above a "CU" row only when flagged. This branch takes the
                    ' pairs not caught above, where the user's CustomGroupId is empty or the
                    ' custom parents differ.
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "OU" AndAlso node2Type = "CU" Then
                    ' The same rule applies to an offline user against a "CU" row.
                    If UserSearch1 Then
                        RetVal = -1
                    Else
                        RetVal = 1
                    End If
                ElseIf node1Type = "CU" AndAlso node2Type = "OU" Then
                    RetVal = 1
                ElseIf node1Type = "CU" AndAlso node2Type = "U" Then
                    RetVal = 1

                    '***********************************************************************
                    ' Sorting for Offline User and Online User
                    '***********************************************************************
                ElseIf (OFFLINEUSER_SEPARATEGROUP OrElse filter OrElse SORT_VIEW = SortType.Nick) AndAlso node1Type = "OU" AndAlso node2Type = "U" Then
                    ' Two search hits from the same group order by rank and then name. Two search
                    ' hits from different groups resolve to 1, because the types here are fixed as
                    ' "OU" then "U".
                    If UserSearch1 AndAlso UserSearch2 Then
                        If node1ParentId = node2ParentId Then
                            If node1Rank > node2Rank Then
                                RetVal = -1
                            ElseIf node1Rank < node2Rank Then
                                RetVal = 1
                            Else
                                RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                            End If
                        ElseIf node1ParentId <> node2ParentId Then
                            If node1Type = "U" AndAlso node2Type = "U" OrElse node1Type = "OU" AndAlso node2Type = "OU" Then
                                RetVal = String.Compare(node1ParentId, node2ParentId)
                            ElseIf node1Type = "U" AndAlso node2Type = "OU" Then
                                RetVal = -1
                            ElseIf node1Type = "OU" AndAlso node2Type = "U" Then
                                RetVal = 1
                            ElseIf UserSearch1 Then
                                RetVal = -1
                            Else
                                RetVal = 1
                            End If
                        Else
                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                        End If
                    ElseIf UserSearch1 Then
                        ' Exactly one row is flagged, and it goes above whatever its online state.
                        RetVal = -1
                    ElseIf UserSearch2 Then
                        RetVal = 1
                    ElseIf node1ParentId = node2ParentId Then
                        ' Neither row is flagged. Rows in the same group order by rank and display
                        ' text, and after that come favourite group and then GroupName text.
                        If node1Rank > node2Rank Then
                            RetVal = -1
                        ElseIf node1Rank < node2Rank Then
                            RetVal = 1
                        Else
                            RetVal = String.Compare(Mid(Node1, 1, InStr(Node1, ">") - 1), Mid(Node2, 1, InStr(Node2, ">") - 1))
                        End If
                    ElseIf IsFavouriteGroup(node1ParentId) AndAlso IsFavouriteGroup(node2ParentId) = False Then
                        RetVal = -1
                    ElseIf IsFavouriteGroup(node1ParentId) = False AndAlso IsFavouriteGroup(node2ParentId) Then
                        RetVal = 1
                    Else
                        RetVal = String.Compare(node1ParentId, node2ParentId)
                    End If
                End If

            Catch ex As Exception
                ' Every exception raised inside the Try is logged here and then swallowed. This
                ' covers a failed cell cast, a failed String to Boolean conversion, Mid with a
                ' negative length, and Equals called on Nothing. The offending pair sorts as equal
                ' and the whole sort is not aborted.
                OM.Common.Func.LogData(ex)
            End Try

            ' RetVal is still 0 when no branch matches the pair, for instance two "O" rows, two
            ' "C" rows or a row whose Tag is Nothing, and also after the Catch has run. A result
            ' of 0 tells the sort that the two rows are equal.
            Return RetVal
        End Function


#End Region
    End Class

#End Region


End Class
