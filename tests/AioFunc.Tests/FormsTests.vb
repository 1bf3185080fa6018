''' <summary>
''' Checks two Windows Forms helpers. HtmlDataGridView must draw a cell's markup as formatted text,
''' not as the raw tags, and must refuse editing in that cell while still allowing it in a plain
''' one. MessageBoxHelper must reject a null owner and show its dialog on the owner's thread. The
''' grid test builds each form with Shown, measures the first cell with InkWidth, and compares the
''' result against a plain DataGridView given the same string.
''' </summary>
Public Class HtmlDataGridViewTests
    ''' <summary>Width of the dark pixels that the grid paints in its first cell.</summary>
    Private Shared Function InkWidth(grid As DataGridView) As Integer
        Dim cell As Rectangle = grid.GetCellDisplayRectangle(0, 0, False)
        Using shot As New Bitmap(grid.Width, grid.Height)
            grid.DrawToBitmap(shot, New Rectangle(0, 0, grid.Width, grid.Height))
            ' Keeps each x column that has at least one pixel darker than brightness 0.4 in the
            ' cell's inner rows. The scan stays 2 pixels in from every edge so the cell borders
            ' are not counted.
            Dim columns = Enumerable.Range(cell.Left + 2, cell.Width - 4).Where(Function(x) Enumerable.Range(cell.Top + 2, cell.Height - 4).Any(Function(y) shot.GetPixel(x, y).GetBrightness() < 0.4F)).ToList()
            ' Returns the span from the first inked column to the last, so gaps between words
            ' count. For example, ink at columns 10 to 12 and at 40 gives 40 - 10 + 1 = 31, and a
            ' cell with no ink gives 0.
            Return If(columns.Count = 0, 0, columns.Last() - columns.First() + 1)
        End Using
    End Function

    ''' <summary>Shows the grid on a form with the value in its first row and "plain text" below.</summary>
    Private Shared Function Shown(grid As DataGridView, value As String) As Form
        Dim form As New Form With {.Width = 400, .Height = 200}
        grid.Dock = DockStyle.Fill
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        form.Controls.Add(grid)
        grid.Columns.Add("Name", "Name")
        grid.Columns(0).Width = 300
        grid.Rows.Add(value)
        grid.Rows.Add("plain text")
        form.Show()
        ' A selected cell is painted in the highlight colour, which could count as dark pixels in
        ' InkWidth's scan.
        grid.ClearSelection()
        ' Lets the pending layout and paint messages run before the caller draws the grid into a
        ' bitmap.
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub DrawsMarkupAndKeepsItReadOnly()
        OnMessageLoop(
            Function()
                Dim raw As Integer
                Using form As Form = Shown(New DataGridView(), "<b>Bold</b> name")
                    raw = InkWidth(CType(form.Controls(0), DataGridView))
                End Using
                Dim grid As New HtmlDataGridView(), editsBegun As Integer = 0
                AddHandler grid.CellBeginEdit, Sub(sender, e) editsBegun += 1
                Using form As Form = Shown(grid, "<b>Bold</b> name")
                    ' Literal tags such as <b> and </b> take up width, so the rendered cell must
                    ' show some ink but strictly less than the plain grid's.
                    Assert.InRange(InkWidth(grid), 1, raw - 1)
                    grid.CurrentCell = grid.Rows(0).Cells(0)
                    ' The row holding markup must refuse to enter edit mode.
                    Assert.False(grid.BeginEdit(False))
                    grid.CurrentCell = grid.Rows(1).Cells(0)
                    ' The "plain text" row must still be editable.
                    Assert.True(grid.BeginEdit(False))
                    ' Both attempts, including the refused one, are expected to raise
                    ' CellBeginEdit to subscribers.
                    Assert.Equal(2, editsBegun)
                End Using
                Return Task.FromResult(True)
            End Function)
    End Sub
End Class

Public Class MessageBoxHelperTests
    <Fact>
    Public Sub RefusesANullOwner()
        Assert.Throws(Of ArgumentNullException)(Function() MessageBoxHelper.Show(Nothing, "text", "title", MessageBoxButtons.OK, MessageBoxIcon.Information))
    End Sub

    <Fact>
    Public Sub ShowsOnTheOwnersThreadFromAnother()
        ' Control.Invoke runs the lambda on the thread that owns UiOwner's handle, so this records
        ' that thread's id.
        Dim ownerThread As Integer = CInt(UiOwner.Invoke(Function() Thread.CurrentThread.ManagedThreadId))
        Using closer As New DialogCloser()
            ' Called from the test's own thread, not from UiOwner's thread. OK is expected back.
            Assert.Equal(DialogResult.OK, MessageBoxHelper.Show(UiOwner, "Download finished", "Seedr", MessageBoxButtons.OK, MessageBoxIcon.Information))
            ' Exactly one dialog must be recorded, and its text must begin with the given title
            ' followed by " | ".
            Assert.StartsWith("Seedr | ", closer.Seen.Single())
            ' The dialog must appear on the owner's thread recorded above, not on the caller's
            ' thread.
            Assert.Equal(ownerThread, closer.ShownOnThreads.Single())
        End Using
    End Sub
End Class
