Public Class Diff3DDat2

End Class
