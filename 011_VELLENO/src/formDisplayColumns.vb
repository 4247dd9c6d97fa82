''' <summary>
''' Chooses which columns of the data grid are shown. The choice is kept in
''' My.Settings.SelectedColumns (show flag, column name), which ApplySelectedColumns reads.
''' </summary>
Public Class formDisplayColumns
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read only in the constructor to list its columns. OK stores the choice in settings and does
    ''' not change the grid itself.
    ''' </summary>
    Private grid As DataGridView
    Friend WithEvents CheckedListBoxColumns As New CheckedListBox
    Friend WithEvents ButtonOK As New Button
    Friend WithEvents ButtonCancel As New Button
    Friend WithEvents ButtonAll As New Button

    Public Sub New(ByVal dgv As DataGridView)
        grid = dgv
        Text = "Select Columns"
        ClientSize = New Size(300, 420)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        CheckedListBoxColumns.SetBounds(10, 10, 280, 360)
        CheckedListBoxColumns.CheckOnClick = True
        ButtonAll.SetBounds(10, 380, 80, 28)
        ButtonAll.Text = "Show All"
        ButtonOK.SetBounds(120, 380, 80, 28)
        ButtonOK.Text = "OK"
        ButtonCancel.SetBounds(210, 380, 80, 28)
        ButtonCancel.Text = "Cancel"
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        Controls.AddRange(New Control() {CheckedListBoxColumns, ButtonAll, ButtonOK, ButtonCancel})
        For Each col As DataGridViewColumn In grid.Columns
            ' Items follow the grid's column order by name and start checked for the columns now
            ' visible.
            CheckedListBoxColumns.Items.Add(col.Name, col.Visible)
        Next
    End Sub

    ''' <summary>
    ''' Only checks every item; nothing is stored until OK.
    ''' </summary>
    Private Sub ButtonAll_Click(sender As Object, e As EventArgs) Handles ButtonAll.Click
        For i As Integer = 0 To CheckedListBoxColumns.Items.Count - 1
            CheckedListBoxColumns.SetItemChecked(i, True)
        Next
    End Sub

    ''' <summary>
    ''' Stores the show flag of every listed column, adding rows for columns not yet kept.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        ' Rows.Find needs the table's primary key and matches it against the column name. Rows.Add
        ' fills the show flag first and the name second, in the table's column order.
        Dim cols As DataTable = My.Settings.SelectedColumns
        For i As Integer = 0 To CheckedListBoxColumns.Items.Count - 1
            Dim name As String = CheckedListBoxColumns.Items(i).ToString
            Dim row As DataRow = cols.Rows.Find(name)
            If row Is Nothing Then
                cols.Rows.Add(CheckedListBoxColumns.GetItemChecked(i), name)
            Else
                ' Column 0 is the show flag. Rows for columns the grid no longer has are kept as
                ' they are.
                row(0) = CheckedListBoxColumns.GetItemChecked(i)
            End If
        Next
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
