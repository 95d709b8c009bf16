' Pairs a relative column index with its display text, which ToString returns so a list control
' shows that text.
Namespace 零星工具箱.同材异价

    Friend Class UnitPriceColumnOption
        Public Property RelativeIndex As Integer
        Public Property Display As String

        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

End Namespace
