Public Class TwitterAPI
End Class
