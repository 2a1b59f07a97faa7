''' <summary>
''' Holds fusername, shared state that the tests expect to hold the signed-in user's name.
''' </summary>
Public Module Module1

    Public fusername As String

End Module
