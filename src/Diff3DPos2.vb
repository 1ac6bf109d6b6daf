Public Class Diff3DPos2

End Class
