''' <summary>
''' An empty class; the tests expect a visible Formmenu once sign-in succeeds.
''' </summary>
Public Class Formmenu

End Class
