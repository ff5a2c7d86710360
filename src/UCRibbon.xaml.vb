Partial Public Class UCRibbon

End Class
