Public Class SpareScreenA
End Class
