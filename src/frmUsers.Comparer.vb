' The other part of frmUsers.CDataGridViewComparer: its separator, the search-result flag and constructors.
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    Partial Public Class CDataGridViewComparer
        Inherits Comparer(Of String)

        ' Same separator as the packed "cellgrid" rows of frmUsers.
        Private Const TXTSEPARATOR As String = "|^|"
        ' True when the rows are search results rather than the normal list.
        Private filter As Boolean = False

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal isFilter As Boolean)
            MyBase.New()
            filter = isFilter
        End Sub
    End Class

End Class
