' Stand-in for the AdvTree control of DevComponents DotNetBar, a commercial Windows Forms suite
' that no registry serves: a plain list of rows, with only the members that the program calls.
Namespace DevComponents.AdvTree
    Public Class AdvTree
        Inherits ScrollableControl
        Public ReadOnly Property Nodes As New List(Of Node)
        Sub New()
            AutoScroll = True
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = SystemColors.Window
        End Sub
        ''' <summary>Draws each visible node as a row on its style's back colour, the cells' texts
        ''' in columns as wide as their longest text.</summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim rows = Nodes.Where(Function(n) n.Visible).ToList
            Dim rowHeight = Font.Height + 4
            Dim columns = If(rows.Count = 0, 0, rows.Max(Function(n) n.Cells.Count))
            Dim widths = Enumerable.Range(0, columns).Select(Function(c) rows.Where(Function(n) n.Cells.Count > c).Max(Function(n) CInt(e.Graphics.MeasureString(n.Cells(c).Text, Font).Width) + 12)).ToList
            Dim rowWidth = widths.Sum
            AutoScrollMinSize = New Size(rowWidth, rows.Count * rowHeight)
            e.Graphics.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)
            Using textBrush As New SolidBrush(ForeColor)
                For r = 0 To rows.Count - 1
                    Dim y = r * rowHeight
                    If rows(r).Style IsNot Nothing Then
                        Using backBrush As New SolidBrush(rows(r).Style.BackColor)
                            e.Graphics.FillRectangle(backBrush, 0, y, Math.Max(rowWidth, ClientSize.Width), rowHeight)
                        End Using
                    End If
                    Dim x = 0
                    For c = 0 To rows(r).Cells.Count - 1
                        e.Graphics.DrawString(rows(r).Cells(c).Text, Font, textBrush, x + 4, y + 2)
                        x += widths(c)
                    Next
                Next
            End Using
        End Sub
    End Class
    Public Class Node
        Public Property Visible As Boolean = True
        Public ReadOnly Property Cells As New List(Of Cell)
        Public Property Style As DotNetBar.ElementStyle
    End Class
    Public Class Cell
        Sub New(text As String)
            Me.Text = text
        End Sub
        Public Property Text As String
    End Class
End Namespace
Namespace DevComponents.DotNetBar
    Public Class ElementStyle
        Public Property BackColor As Color
    End Class
End Namespace
