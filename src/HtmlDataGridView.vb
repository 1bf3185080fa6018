' Extends DataGridView so that cells whose text contains both "<" and ">" are drawn as rich text.
' Each such cell's text is converted to RTF, rendered by an off-screen RichTextBox into a bitmap,
' and the bitmap is painted into the cell. Editing is blocked for those cells. Other cells get
' their text drawn with a black brush.
Imports System.Drawing
Imports System.Windows.Forms

Public Class HtmlDataGridView
    Inherits DataGridView

    Public Sub New()
        MyBase.New()
        ' Double buffering cuts flicker from repainting cells with bitmaps.
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
        MyBase.OnCellPainting(e)

        ' Negative indexes mean header cells, which are left to the base painting.
        If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 Then
            Dim cellValue As String = Me.Rows(e.RowIndex).Cells(e.ColumnIndex).Value?.ToString()

            If Not String.IsNullOrEmpty(cellValue) AndAlso IsHtml(cellValue) Then
                RenderHtml(e.Graphics, e.CellBounds, cellValue)

                ' Marks the cell as painted so the grid skips its default drawing over the
                ' rendered bitmap.
                e.Handled = True
            Else
                ' For non-HTML cell values, draw default text
                e.Graphics.DrawString(cellValue, e.CellStyle.Font, Brushes.Black, e.CellBounds)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any text containing both characters counts, in any order, so "a &gt; b &lt; c" is also
    ''' treated as HTML.
    ''' </summary>
    Private Function IsHtml(text As String) As Boolean
        ' Check if the text contains HTML tags
        Return text.Contains("<") AndAlso text.Contains(">")
    End Function

    ''' <summary>
    ''' A new RichTextBox and bitmap sized to the cell are created and disposed on every paint of
    ''' every HTML cell.
    ''' </summary>
    Private Sub RenderHtml(graphics As Graphics, bounds As Rectangle, html As String)
        Using richTextBox As New RichTextBox()
            richTextBox.Rtf = HtmlToRtf(html)
            richTextBox.Width = bounds.Width
            richTextBox.Height = bounds.Height
            Using bitmap As New Bitmap(bounds.Width, bounds.Height)
                richTextBox.DrawToBitmap(bitmap, New Rectangle(0, 0, bounds.Width, bounds.Height))
                graphics.DrawImage(bitmap, bounds)
            End Using
        End Using
    End Sub

    Private Function HtmlToRtf(html As String) As String
        ' Simple conversion of bold tags to RTF
        Dim rtfText As String = "{\rtf1\ansi " & html.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}").Replace("<b>", "\b ").Replace("</b>", "\b0 ") & "}"
        Return rtfText
    End Function

    Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
        MyBase.OnCellBeginEdit(e)
        ' Uses the same IsHtml test as painting, so exactly the cells drawn as rich text are
        ' read-only.
        Dim cellValue As String = Me.Rows(e.RowIndex).Cells(e.ColumnIndex).Value?.ToString()

        If Not String.IsNullOrEmpty(cellValue) AndAlso IsHtml(cellValue) Then
            e.Cancel = True ' Prevent editing
        End If
    End Sub
End Class
