''' <summary>
''' Progress window for 增加行高: the 自动列宽 progress window with its own title.
''' </summary>
Friend Class BeautifyProgressDialog
    Inherits BeautifyColumnWidthProgressDialog

    Public Sub New()
        Me.Text = "增加行高"
    End Sub
End Class
