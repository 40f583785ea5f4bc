' Stand-in for Microsoft.VisualBasic.PowerPacks (not available here): a ShapeContainer control that draws its LineShapes.
Namespace Global.Microsoft.VisualBasic.PowerPacks
    Public MustInherit Class Shape
        Inherits System.ComponentModel.Component
        Private _borderColor As Color = SystemColors.WindowText
        Private _borderWidth As Integer = 1
        Private _visible As Boolean = True

        Public Property Name As String
        Public Property Parent As ShapeContainer

        Public Property BorderColor As Color
            Get
                Return _borderColor
            End Get
            Set(value As Color)
                _borderColor = value
                Invalidate()
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                Return _borderWidth
            End Get
            Set(value As Integer)
                _borderWidth = value
                Invalidate()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Invalidate()
            End Set
        End Property

        Protected Sub Invalidate()
            If Parent IsNot Nothing Then Parent.Invalidate()
        End Sub

        Protected Friend MustOverride Sub Draw(g As Graphics)
    End Class

    Public Class LineShape
        Inherits Shape
        Private _x1, _y1, _x2, _y2 As Integer

        Public Property X1 As Integer
            Get
                Return _x1
            End Get
            Set(value As Integer)
                _x1 = value
                Invalidate()
            End Set
        End Property

        Public Property Y1 As Integer
            Get
                Return _y1
            End Get
            Set(value As Integer)
                _y1 = value
                Invalidate()
            End Set
        End Property

        Public Property X2 As Integer
            Get
                Return _x2
            End Get
            Set(value As Integer)
                _x2 = value
                Invalidate()
            End Set
        End Property

        Public Property Y2 As Integer
            Get
                Return _y2
            End Get
            Set(value As Integer)
                _y2 = value
                Invalidate()
            End Set
        End Property

        Protected Friend Overrides Sub Draw(g As Graphics)
            ' The line is always drawn solid. The PowerPacks LineShape also has a BorderStyle for
            ' dashed or dotted lines, which this stub lacks.
            Using p As New Pen(BorderColor, BorderWidth)
                g.DrawLine(p, X1, Y1, X2, Y2)
            End Using
        End Sub
    End Class

    Public Class ShapeCollection
        Inherits System.Collections.ObjectModel.Collection(Of Shape)
        Private ReadOnly _owner As ShapeContainer

        Public Sub New(owner As ShapeContainer)
            _owner = owner
        End Sub

        Public Sub AddRange(shapes As Shape())
            For Each s As Shape In shapes
                Add(s)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Shape)
            MyBase.InsertItem(index, item)
            item.Parent = _owner
            _owner.Invalidate()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Parent = Nothing
            MyBase.RemoveItem(index)
            _owner.Invalidate()
        End Sub
    End Class

    ''' <summary>Holds shapes and draws them on its parent's surface (under the parent's controls); it takes no room itself.</summary>
    Public Class ShapeContainer
        Inherits UserControl
        Private _host As Control
        Public ReadOnly Property Shapes As ShapeCollection

        Public Sub New()
            Shapes = New ShapeCollection(Me)
        End Sub

        ''' <summary>
        ''' Width and height are always forced to zero, so the container covers no area and its
        ''' shapes get no clicks or other mouse input. In PowerPacks the container fills its parent
        ''' and shapes raise their own mouse events.
        ''' </summary>
        Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
            MyBase.SetBoundsCore(x, y, 0, 0, specified)
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If _host IsNot Nothing Then RemoveHandler _host.Paint, AddressOf HostPaint
            _host = Parent
            If _host IsNot Nothing Then
                AddHandler _host.Paint, AddressOf HostPaint
                _host.Invalidate()
            End If
        End Sub

        Public Shadows Sub Invalidate()
            If _host IsNot Nothing Then _host.Invalidate()
        End Sub

        Private Sub HostPaint(sender As Object, e As PaintEventArgs)
            For Each s As Shape In Shapes
                If s.Visible Then s.Draw(e.Graphics)
            Next
        End Sub
    End Class
End Namespace
