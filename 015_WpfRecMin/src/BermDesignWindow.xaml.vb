Partial Class BermDesignWindow
End Class
