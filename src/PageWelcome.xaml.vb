''' <summary>
''' Declares the welcome page class and adds no members or logic.
''' </summary>
Public Class PageWelcome

End Class
