''' <summary>
''' Holds one header row, an ordered list of data rows and one footer row, and moves them to and
''' from a text file with one row per line. LoadFromFile sorts each line by its prefix: lines
''' starting with "H0" become the header, lines starting with "T0" become the footer, and all other
''' lines are appended as data rows in file order. A later "H0" or "T0" line replaces an earlier
''' one. SaveToFile writes the header, then the data rows, then the footer. Because contentRows
''' creates its list on first use, rows can be added before any file is loaded.
''' </summary>
Public Class ADAPFixedWidthDocument
    Private mHeaderRow As ADAPFixedWidthHeaderRow
    Private mFooterRow As ADAPFixedWidthFooterRow
    Private mContentRows As List(Of ADAPFixedWidthDataRow)

    Public Sub New()

    End Sub
    ''' <summary>
    ''' HeaderRow and FooterRow must both be set before saving, or writing their content throws;
    ''' the file is closed either way.
    ''' </summary>
    Public Sub SaveToFile(ByVal filePath As String)

        ' Deleting first matters because FileMode.OpenOrCreate does not truncate, so a shorter
        ' save would otherwise keep leftover bytes from a longer old file.
        If (System.IO.File.Exists(filePath)) Then System.IO.File.Delete(filePath)

        Dim outputStream As System.IO.Stream = New System.IO.FileStream(filePath, IO.FileMode.OpenOrCreate)
        Using outputWriter As IO.StreamWriter = New IO.StreamWriter(outputStream, System.Text.Encoding.Default)

            outputWriter.Write(mHeaderRow.content)
            outputWriter.Write(vbCrLf)

            For Each pContentRow As ADAPFixedWidthDataRow In contentRows
                outputWriter.Write(pContentRow.content)
                outputWriter.Write(vbCrLf)
            Next

            ' No line break follows the footer, so the file ends on the footer text.
            outputWriter.Write(mFooterRow.content)

            outputStream.Flush()
            outputWriter.Flush()
            outputWriter.Close()
            outputStream.Close()
        End Using

    End Sub
    Public Sub LoadFromFile(ByVal filePath As String)

        Dim inputStream As System.IO.Stream = New System.IO.FileStream(filePath, System.IO.FileMode.Open)
        Dim inputReader As IO.StreamReader = New IO.StreamReader(inputStream)

        Dim inputLine As String = inputReader.ReadLine()

        ' ReadLine returns Nothing at end of file, and Nothing equals "" in Visual Basic. The loop
        ' therefore stops either at end of file or at the first blank line, and any lines after a
        ' blank line are ignored.
        Do Until inputLine = ""

            If (inputLine.StartsWith("H0")) Then
                Me.HeaderRow = New ADAPFixedWidthHeaderRow(inputLine.ToCharArray())
            ElseIf (inputLine.StartsWith("T0")) Then
                Me.FooterRow = New ADAPFixedWidthFooterRow(inputLine.ToCharArray())
            Else
                Me.addContentRow(New ADAPFixedWidthDataRow(inputLine.ToCharArray()))
            End If
            inputLine = inputReader.ReadLine()
        Loop

        inputStream.Flush()
        inputReader.Close()
        inputStream.Close()
    End Sub
    Public Property HeaderRow() As ADAPFixedWidthHeaderRow
        Get
            Return mHeaderRow
        End Get
        Set(value As ADAPFixedWidthHeaderRow)
            mHeaderRow = value
        End Set
    End Property
    Public Property FooterRow() As ADAPFixedWidthFooterRow
        Get
            Return mFooterRow
        End Get
        Set(value As ADAPFixedWidthFooterRow)
            mFooterRow = value
        End Set
    End Property
    Public Sub addContentRow(ByVal contentRow As ADAPFixedWidthDataRow)
        contentRows.Add(contentRow)
    End Sub
    Public ReadOnly Property contentRows() As List(Of ADAPFixedWidthDataRow)
        Get
            ' The list is created lazily, so addContentRow and SaveToFile never see a null list.
            If (IsNothing(mContentRows)) Then mContentRows = New List(Of ADAPFixedWidthDataRow)
            Return mContentRows
        End Get
    End Property

End Class
