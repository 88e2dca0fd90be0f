Public Class SpareScreenB

End Class
