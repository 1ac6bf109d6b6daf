Public Class Diff3DPos0

End Class
