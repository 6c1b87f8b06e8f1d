''' <summary>A fresh folder under the system temp folder for one test.</summary>
Public Module TestDirs
    Public Function Make(prefix As String) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "cwtests", prefix & "-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function
End Module
