Public Class Diff3DPos3

End Class
