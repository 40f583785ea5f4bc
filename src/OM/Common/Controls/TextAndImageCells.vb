' Grid column and cells that show a text with an image at its left; the cells also carry the data of the row
' (user, department, custom group, chat room, recent chat) that the lists sort and act on.
Imports OM.Packet

Namespace Global.OM.Common

    ''' <summary>
    ''' The layout type is read by the column's constructor to choose the cell template, and by the
    ''' cells to decide whether an image is painted.
    ''' </summary>
    Public Enum TextAndImageType
        ' Image at the left of the text.
        Image
        ' Text only.
        Text
        ' Image at the left of the text; the cell carries group-member data.
        Left
    End Enum

    Public Class TextAndImageColumn
        Inherits DataGridViewTextBoxColumn

        Private _image As Image
        Private _layoutType As TextAndImageType

        Friend ReadOnly Property LayoutType As TextAndImageType
            Get
                Return _layoutType
            End Get
        End Property

        Public Sub New()
            ' The parameterless constructor uses TextAndImageCell, the user-list cell. New(type)
            ' instead uses GroupsTextAndImageCell for Left and PlainTextAndImageCell for any other
            ' type, so New(TextAndImageType.Image) does not give user-list cells.
            Me.New(TextAndImageType.Image, New TextAndImageCell)
        End Sub

        Public Sub New(ByVal type As TextAndImageType)
            Me.New(type, If(type = TextAndImageType.Left, CType(New GroupsTextAndImageCell, DataGridViewCell), New PlainTextAndImageCell))
        End Sub

        Private Sub New(type As TextAndImageType, template As DataGridViewCell)
            _layoutType = type
            ' The grid clones CellTemplate for each new row, so this choice decides the class, and
            ' therefore the data properties, of every cell in the column.
            CellTemplate = template
        End Sub

        Public Overrides Function Clone() As Object
            ' The private fields are copied by hand. Without these lines a cloned column would
            ' lose its image and fall back to the first enum value, Image, as its layout.
            Dim c As TextAndImageColumn = CType(MyBase.Clone(), TextAndImageColumn)
            c._image = _image
            c._layoutType = _layoutType
            Return c
        End Function

        ''' <summary>Image of the cells that have none of their own.</summary>
        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                ' The column is repainted only when it belongs to a grid; ?. skips the call for a
                ' column not yet added.
                DataGridView?.InvalidateColumn(Index)
            End Set
        End Property

    End Class

    ''' <summary>Text cell that draws an image (its own or the column's) at its left.</summary>
    Public MustInherit Class TextAndImageCellBase
        Inherits DataGridViewTextBoxCell

        Private _image As Image

        ' Setting it does not repaint: the grid sets it while it fetches the values it paints.
        Public Property Image As Image
            Get
                ' The cell's own image wins; otherwise the column's image is used, and a cell in
                ' any other kind of column gets Nothing.
                If _image IsNot Nothing Then Return _image
                Dim col = TryCast(OwningColumn, TextAndImageColumn)
                Return If(col Is Nothing, Nothing, col.Image)
            End Get
            Set(value As Image)
                _image = value
            End Set
        End Property

        Private ReadOnly Property ShowsImage As Boolean
            Get
                Dim col = TryCast(OwningColumn, TextAndImageColumn)
                ' The Text layout hides the image even when one is set, while a cell outside a
                ' TextAndImageColumn still shows its own image.
                Return Image IsNot Nothing AndAlso (col Is Nothing OrElse col.LayoutType <> TextAndImageType.Text)
            End Get
        End Property

        Public Overrides Function Clone() As Object
            Dim c As TextAndImageCellBase = CType(MyBase.Clone(), TextAndImageCellBase)
            ' The grid creates row cells by cloning the template, so the image must be copied here
            ' or new rows would lose it.
            c._image = _image
            Return c
        End Function

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates,
                                      value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle,
                                      advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
            Dim img As Image = If(ShowsImage, Image, Nothing)
            If img IsNot Nothing Then
                ' The image is scaled to the cell height less 4 pixels and is never enlarged. For
                ' example, a 32x32 image in a 24-pixel row gives size = 20 and w = CInt(32 * 20 /
                ' 32) = 20. The left padding becomes 26 and the image is drawn at X + 3, Y + 2.
                Dim size As Integer = Math.Min(img.Height, cellBounds.Height - 4)
                Dim w As Integer = CInt(img.Width * (size / img.Height))
                ' The left padding is replaced by w + 6, leaving 3 pixels before and 3 after the
                ' image, so the base Paint draws the text to the right of it. The other padding
                ' sides are kept.
                cellStyle.Padding = New Padding(w + 6, cellStyle.Padding.Top, cellStyle.Padding.Right, cellStyle.Padding.Bottom)
                MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
                ' Saving, clipping and restoring keeps the image inside this cell and gives the
                ' grid back its own clip for the cells it paints afterwards.
                Dim state = graphics.Save()
                graphics.SetClip(cellBounds)
                graphics.DrawImage(img, cellBounds.X + 3, cellBounds.Y + (cellBounds.Height - size) \ 2, w, size)
                graphics.Restore(state)
            Else
                MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
            End If
        End Sub

    End Class

    ''' <summary>Cell of the user list: a user, department, custom group, chat room or recent chat row.</summary>
    Public Class TextAndImageCell
        Inherits TextAndImageCellBase

        Public Property Key As Jid
        Public Property UserId As Long
        Public Property User As Boolean
        Public Property status As OM.User.UserStatus
        Public Property Rank As Long
        Public Property GroupName As String = String.Empty
        Public Property IsDefaultGroup As Boolean
        Public Property CustomGroupId As String = String.Empty
        Public Property CustomChatGroupName As String = String.Empty
        Public Property IsUsersSearch As Boolean
        Public Property Expand As Boolean
        Public Property DeviceImage As Image
        Public Property ckey As String = String.Empty
        Public Property chatroomid As String = String.Empty
        Public Property chatroomUserscount As Integer
        Public Property role As String = String.Empty
        Public Property LeaveChatroom As Boolean
        Public Property LastMessage As String = String.Empty
        Public Property FromName As String = String.Empty
        Public Property NewMessage As Boolean
        Public Property Recentcount As Integer
        Public Property MessageUpdatedDate As DateTime
        Public Property incoming As Boolean
        Public Property IsAcknowledgement As Boolean
        Public Property IsDelivered As Boolean
        Public Property IsServerDelivered As Boolean
        Public Property IsEdit As Boolean
        Public Property IsUnread As Boolean
        ' Row marked by a click (mrow) or a double click (dblclickrow).
        Public Property mrow As Boolean
        Public Property dblclickrow As Boolean

        Public Overrides Function Clone() As Object
            Dim c As TextAndImageCell = CType(MyBase.Clone(), TextAndImageCell)
            ' Every property is copied by hand because the base Clone copies only the text-cell
            ' state and the image. A property added to this class must be added here too, or it is
            ' lost when the grid clones the template for new rows.
            c.Key = Key : c.UserId = UserId : c.User = User : c.status = status : c.Rank = Rank : c.GroupName = GroupName
            c.IsDefaultGroup = IsDefaultGroup : c.CustomGroupId = CustomGroupId : c.CustomChatGroupName = CustomChatGroupName
            c.IsUsersSearch = IsUsersSearch : c.Expand = Expand : c.DeviceImage = DeviceImage : c.ckey = ckey : c.chatroomid = chatroomid
            c.chatroomUserscount = chatroomUserscount : c.role = role : c.LeaveChatroom = LeaveChatroom : c.LastMessage = LastMessage
            c.FromName = FromName : c.NewMessage = NewMessage : c.Recentcount = Recentcount : c.MessageUpdatedDate = MessageUpdatedDate
            c.incoming = incoming : c.IsAcknowledgement = IsAcknowledgement : c.IsDelivered = IsDelivered
            c.IsServerDelivered = IsServerDelivered : c.IsEdit = IsEdit : c.IsUnread = IsUnread : c.mrow = mrow : c.dblclickrow = dblclickrow
            Return c
        End Function

    End Class

    ''' <summary>Cell of the custom group / chat room member lists.</summary>
    Public Class GroupsTextAndImageCell
        Inherits TextAndImageCellBase

        Public Property UserId As Long
        Public Property status As OM.User.UserStatus
        ' "A" admin, "M" member, "O" owner.
        Public Property role As String = String.Empty
        Public Property RemoveGCUser As Boolean

        Public Overrides Function Clone() As Object
            Dim c As GroupsTextAndImageCell = CType(MyBase.Clone(), GroupsTextAndImageCell)
            ' As in TextAndImageCell, every added property must be copied here as well, or cloned
            ' cells lose it.
            c.UserId = UserId : c.status = status : c.role = role : c.RemoveGCUser = RemoveGCUser
            Return c
        End Function

    End Class

    ''' <summary>Plain text cell with an image.</summary>
    Public Class PlainTextAndImageCell
        Inherits TextAndImageCellBase
    End Class

End Namespace
