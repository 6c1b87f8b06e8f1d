''' <summary>The base form of the program's main window.</summary>
Public Class ScreenGrabForm
    Inherits Form
End Class
