Partial Class WPrinter

End Class
