' Flat drop-down: a ComboBox hosted in a padded control whose padding shows as a flat border.
Namespace Global.OM.Common

    ''' <summary>
    ''' The ComboBox fills the control and the one-pixel padding set in the constructor leaves a
    ''' ring around it; OnPaint draws the flat border in FlatBackColor on that ring.
    ''' </summary>
    Public Class FlatDropDown
        Inherits UserControl

        ''' <summary>
        ''' The ComboBox is exposed with its events so forms can fill its items and handle its
        ''' events directly; DropDownStyle, ComboBoxEnabled, Text and Font only forward to it.
        ''' </summary>
        Public WithEvents CBox As New ComboBox

        Private _flatBackColor As Color = Color.LightGray

        Public Sub New()
            CBox.FlatStyle = FlatStyle.Flat
            CBox.Dock = DockStyle.Fill
            CBox.Margin = New Padding(0)
            ' With the ComboBox docked to fill, a padding of 1 leaves exactly the one-pixel strip
            ' that OnPaint draws on; a larger padding would show the control's own background
            ' between the border and the box.
            Padding = New Padding(1)
            Controls.Add(CBox)
        End Sub

        Public Property DropDownStyle As ComboBoxStyle
            Get
                Return CBox.DropDownStyle
            End Get
            Set(value As ComboBoxStyle)
                CBox.DropDownStyle = value
            End Set
        End Property

        Public Property ComboBoxEnabled As Boolean
            Get
                Return CBox.Enabled
            End Get
            Set(value As Boolean)
                CBox.Enabled = value
            End Set
        End Property

        ''' <summary>Colour of the flat border drawn in the padding.</summary>
        Public Property FlatBackColor As Color
            Get
                Return _flatBackColor
            End Get
            Set(value As Color)
                _flatBackColor = value
                ' Invalidate repaints the border at once in the new colour.
                Invalidate()
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        Public Overrides Property Text As String
            Get
                Return CBox.Text
            End Get
            Set(value As String)
                CBox.Text = value
            End Set
        End Property

        Public Overrides Property Font As Font
            Get
                Return MyBase.Font
            End Get
            Set(value As Font)
                MyBase.Font = value
                ' The font is also given to the ComboBox so that it draws its text with the same
                ' font as the control.
                CBox.Font = value
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using p As New Pen(_flatBackColor)
                ' Width - 1 and Height - 1 are used because a one-pixel pen covers one pixel more
                ' than the rectangle size; full Width and Height would put the right and bottom
                ' edges outside the control.
                e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
            End Using
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            ' Focus that lands on the wrapper is passed on to the ComboBox, so the user can type
            ' or pick at once.
            CBox.Focus()
        End Sub

    End Class

End Namespace
