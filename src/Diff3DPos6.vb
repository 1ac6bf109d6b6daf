Public Class Diff3DPos6

End Class
