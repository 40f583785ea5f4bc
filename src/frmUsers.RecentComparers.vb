' Defines part of the users form: cleanup on close, a dark-mode toggle, a menu item type, and
' string comparers that sort recent-chat entries. Each entry is a string split on "|^|": field 0
' is a name, field 1 a type, and field 3 a key. The comparers look that key up in
' RecentCollection.GetRecent and ICHAT_TABS.GetExtendsArg. They put pinned (istop) entries first,
' then order by chat time or by where the entry appears in a supplied DataTable.
Imports OM.Common.Func
Imports OM.Common.SharedModule
Imports OM.Client.ModuleClient
Imports OM.Common


Imports System.Data.SqlClient
Imports OM.OMDB.ModuleDB
Imports OM.User.ModuleUserInfo
Imports OM.ChatCommands.ModuleChatCommands
Imports OM.File
Imports NHunspellExtender
Imports OM.RD.SharedRDModule
Imports System.Collections
Imports OM.Packet.SharedPacketModule
Imports OM.User.UserInfo
Imports TortaTro.Generic

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stops the scrollbar timer when the form closes; any failure is logged instead of raised, so
    ''' closing still completes.
    ''' </summary>
    Private Sub frmUsers_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            EndScrollbarTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips the shared theme flag; SetDarkModeToMenu keeps the menu check mark in step with
    ''' Template.IS_DARK_THEME.
    ''' </summary>
    Private Sub mnuDarkMode_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles mnuDarkMode.Click
        ChangeTheme(Not Template.IS_DARK_THEME)
    End Sub


    Public Sub SetDarkModeToMenu()
        mnuDarkMode.Checked = Template.IS_DARK_THEME
    End Sub

    ''' <summary>
    ''' Replaces each separator occurrence with "-" so a group name cannot be split as an entry; on
    ''' an exception it logs and returns Nothing.
    ''' </summary>
    Private Function ReplaceGroupName(groupName As String) As String
        Try
            Return groupName.Replace(TXTSEPARATOR, "-")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The label is "text (value)", for example "Hello (F1)" for text "Hello" and value "F1",
    ''' unless the text equals the translated "Preset Settings". Tag keeps the raw value, and
    ''' instantsend keeps the instant argument for the Click handler.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem
        Public instantsend As String
        Public Sub New(ByVal value As String, ByVal text As String, instant As String, handler As EventHandler)
            If text.Equals(ChangeLanguageForText("Preset Settings")) Then
                Me.Text = text
            Else
                Me.Text = String.Concat(text, " (", value, ")")
            End If
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            instantsend = instant
            AddHandler Click, handler
        End Sub
    End Class
    Public Class CDataGridViewRecentOpenedChatComparer
        Inherits Comparer(Of String)

        ''' <summary>
        ''' Supplies the fallback order; only the DataTable constructor sets it, and Compare depends
        ''' on it.
        ''' </summary>
        Private dt As DataTable
        Private Const TXTSEPARATOR As String = "|^|"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(dtt As DataTable)
            MyBase.New()
            dt = dtt
        End Sub

        Public Overrides Function Compare(x As String, y As String) As Integer
            Dim xx = x
            Dim yy = y

            ' Fields 0 and 1 are read outside the Try, so an entry with fewer than two fields
            ' throws to the caller; field 3 is read inside it.
            Dim xValues() = Split(xx, TXTSEPARATOR)
            Dim yValues() = Split(yy, TXTSEPARATOR)
            Dim xType = xValues(1)
            Dim yType = yValues(1)
            Dim xName = xValues(0)
            Dim yName = yValues(0)
            Dim xChar As String = ""
            Dim yChar As String = ""

            Dim xIndex As Integer = 0
            Dim yIndex As Integer = 0
            Try

                xChar = xValues(3)
                yChar = yValues(3)

                ' Takes the first row whose column 0 contains the whole entry string; an entry
                ' with no match keeps index 0 and sorts with the first row.
                Dim xRow As DataRow = dt.AsEnumerable().Where(Function(row) row(0).Contains(String.Format("{0}", _
                                                                                                    xx))).FirstOrDefault()
                If xRow IsNot Nothing Then
                    xIndex = dt.Rows.IndexOf(xRow)
                End If
                Dim yRow As DataRow = dt.AsEnumerable().Where(Function(row) row(0).Contains(String.Format("{0}", _
                                                                                                    yy))).FirstOrDefault()
                If yRow IsNot Nothing Then
                    yIndex = dt.Rows.IndexOf(yRow)
                End If

                Dim xRecent = RecentCollection.GetRecent(xChar)
                Dim yRecent = RecentCollection.GetRecent(yChar)

                Dim xData = ICHAT_TABS.GetExtendsArg(xChar)
                Dim yData = ICHAT_TABS.GetExtendsArg(yChar)
                ' Pinned beats unpinned: x pinned and y not gives -1, so x sorts first. If both or
                ' neither are pinned and both have extended data, the later ChatTime sorts first.
                ' Equal ChatTime gives 0.
                If xRecent.istop AndAlso Not yRecent.istop Then
                    Return -1
                ElseIf yRecent.istop AndAlso Not xRecent.istop Then
                    Return 1
                ElseIf xData IsNot Nothing AndAlso yData IsNot Nothing Then
                    If xData.ChatTime > yData.ChatTime Then
                        Return -1
                    ElseIf xData.ChatTime < yData.ChatTime Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    ' Without extended data for both entries, the order falls back to ascending
                    ' DataTable row position.
                    If xIndex > yIndex Then
                        Return 1
                    ElseIf xIndex < yIndex Then
                        Return -1
                    Else
                        Return 0
                    End If
                End If
            Catch ex As Exception
                ' After logging, the function ends without a Return, so it yields 0 and the pair
                ' counts as equal.
                LogData(ex)
            End Try
        End Function
    End Class
    Public Class CDataGridViewRecentComparer
        Inherits Comparer(Of String)

        ''' <summary>
        ''' Holds the rows that define the base order, set only by the DataTable constructor.
        ''' </summary>
        Private dt As DataTable
        Private Const TXTSEPARATOR As String = "|^|"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(dtt As DataTable)
            MyBase.New()
            dt = dtt
        End Sub

        ''' <summary>
        ''' Works the same as the opened-chat comparer but never looks at ChatTime. Pinned entries
        ''' come first, then ascending row position in dt.
        ''' </summary>
        Public Overrides Function Compare(x As String, y As String) As Integer
            Dim xx = x
            Dim yy = y
            Dim xValues() = Split(xx, TXTSEPARATOR)
            Dim yValues() = Split(yy, TXTSEPARATOR)
            Dim xType = xValues(1)
            Dim yType = yValues(1)
            Dim xName = xValues(0)
            Dim yName = yValues(0)
            Dim xIndex = 0
            Dim yIndex = 0
            Dim xChar As String = ""
            Try
                xChar = xValues(3)
                ' An entry with fewer than four fields throws here. The Catch logs it and returns
                ' 0.
                Dim yChar As String = yValues(3)
                Dim xRow = dt.AsEnumerable().Where(Function(row) row(0).Contains(String.Format("{0}", xx))).FirstOrDefault()
                If xRow IsNot Nothing Then
                    xIndex = dt.Rows.IndexOf(xRow)
                End If
                Dim yRow = dt.AsEnumerable().Where(Function(row) row(0).Contains(String.Format("{0}", yy))).FirstOrDefault()
                If yRow IsNot Nothing Then
                    yIndex = dt.Rows.IndexOf(yRow)
                End If
                Dim xRecent = RecentCollection.GetRecent(xChar)
                Dim yRecent = RecentCollection.GetRecent(yChar)
                If xRecent.istop AndAlso Not yRecent.istop Then
                    Return -1
                ElseIf yRecent.istop AndAlso Not xRecent.istop Then
                    Return 1
                Else
                    If xIndex > yIndex Then
                        Return 1
                    ElseIf xIndex < yIndex Then
                        Return -1
                    Else
                        Return 0
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        End Function
    End Class
    Partial Public Class CDataGridViewFilterComparer
        Implements System.Collections.IComparer
        ''' <summary>
        ''' Column index and filter flag come from the two-argument constructor; the parameterless
        ''' one leaves them at 0 and False.
        ''' </summary>
        Private m_Col As Integer
        Dim filter As Boolean = False
        Public Sub New()
        End Sub
        Public Sub New(ByVal column As Integer, filtter As Boolean)
            m_Col = column
            filter = filtter
        End Sub
    End Class

End Class
