''' <summary>
''' Declares no members, so the application object adds no code of its own here.
''' </summary>
Public Class Application

End Class
