''' <summary>The connection view: server, port, TLS and the user's sign-in; Connect hands them to the main form.</summary>
Public Class CreateInputFile
    Private mInputFileCreator As InputFileCreator

    Public Property fileCreator As InputFileCreator
        Get
            Return mInputFileCreator
        End Get
        Set(value As InputFileCreator)
            mInputFileCreator = value
        End Set
    End Property

    Private Sub cmdConnect_Click(sender As Object, e As EventArgs) Handles cmdConnect.Click
        fileCreator.connect()
    End Sub
End Class
