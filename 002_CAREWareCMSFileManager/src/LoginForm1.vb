''' <summary>The form that InputFileCreator.Button1_Click shows.</summary>
Public Class LoginForm1
    Inherits Form
End Class
