''' <summary>
''' セルの文字列を TextAlign で揃えて描画する DataGridTextBoxColumn。見出しの揃えは Alignment のまま。
''' </summary>
Public Class DataGridTextAlignColumn
    Inherits System.Windows.Forms.DataGridTextBoxColumn

    ''' <summary>
    ''' Center maps to StringAlignment.Center and Right to Far; Left and any other value fall to
    ''' Near.
    ''' </summary>
    Public Property TextAlign As HorizontalAlignment = HorizontalAlignment.Left

    ''' <summary>
    ''' Replaces the base painting: it fills the cell with backBrush, then draws the value in the
    ''' grid's font with foreBrush.
    ''' </summary>
    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
        Dim sf As New StringFormat(StringFormatFlags.NoWrap)
        Select Case TextAlign
            Case HorizontalAlignment.Center
                sf.Alignment = StringAlignment.Center
            Case HorizontalAlignment.Right
                sf.Alignment = StringAlignment.Far
            Case Else
                sf.Alignment = StringAlignment.Near
        End Select
        ' NoWrap keeps the text on one line, and this centres it vertically within bounds.
        sf.LineAlignment = StringAlignment.Center
        Dim value As Object = GetColumnValueAtRow(source, rowNum)
        ' Nothing or DBNull shows NullText; any other value goes through ToString.
        Dim text As String = If(value Is Nothing OrElse value Is DBNull.Value, NullText, value.ToString())
        g.FillRectangle(backBrush, bounds)
        g.DrawString(text, DataGridTableStyle.DataGrid.Font, foreBrush, RectangleF.op_Implicit(bounds), sf)
        ' A new StringFormat is made on each call, so it is disposed here.
        sf.Dispose()
    End Sub

End Class
