''' <summary>
''' Declares no members, so it holds no state and does nothing.
''' </summary>
Public Class Test

End Class 'Test
