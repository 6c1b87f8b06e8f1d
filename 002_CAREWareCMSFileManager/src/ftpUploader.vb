Imports Cw6HttpClient
Imports System.Net

''' <summary>
''' Uploads a file the user picks to the FTP server of the settings FTPServer and FTPPort, as
''' FTPUser with the password typed here, over TLS when FTPSecure is set.
''' </summary>
Public Class ftpUploader

    ''' <summary>
    ''' Fills the form from the saved settings. The password box is left for the user to type each
    ''' time.
    ''' </summary>
    Private Sub ftpUploader_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtServer.Text = My.Settings.FTPServer
        txtPort.Text = My.Settings.FTPPort.ToString
        txtUser.Text = My.Settings.FTPUser
        ckSecure.Checked = My.Settings.FTPSecure
    End Sub

    Private Sub cmdBrowse_Click(sender As Object, e As EventArgs) Handles cmdBrowse.Click
        Dim dialog As New OpenFileDialog
        If dialog.ShowDialog() = DialogResult.OK Then txtFile.Text = dialog.FileName
    End Sub

    Private Sub cmdUpload_Click(sender As Object, e As EventArgs) Handles cmdUpload.Click
        Try
            ' The typed values are stored in the settings first, and the request below is then
            ' built from those settings, not from the text boxes.
            My.Settings.FTPServer = txtServer.Text
            My.Settings.FTPPort = jHelperMethods.nzInt(txtPort.Text, 21)
            My.Settings.FTPUser = txtUser.Text
            My.Settings.FTPSecure = ckSecure.Checked

            Dim request As FtpWebRequest = CType(WebRequest.Create("ftp://" & My.Settings.FTPServer & ":" & My.Settings.FTPPort & "/" & IO.Path.GetFileName(txtFile.Text)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.Credentials = New NetworkCredential(My.Settings.FTPUser, txtPassword.Text)
            request.EnableSsl = My.Settings.FTPSecure
            ' The whole file is read into memory before the connection is opened.
            Dim data As Byte() = IO.File.ReadAllBytes(txtFile.Text)
            Using upload As IO.Stream = request.GetRequestStream()
                upload.Write(data, 0, data.Length)
            End Using
            ' The response is asked for only after Using has closed the request stream. This
            ' completes the upload and gives the server's status text.
            Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
                lblStatus.Text = "Uploaded " & IO.Path.GetFileName(txtFile.Text) & ": " & response.StatusDescription
            End Using
        Catch ex As Exception
            ' Any failure, from a missing file to a refused login, only shows in the label;
            ' nothing is rethrown.
            lblStatus.Text = "Upload failed: " & ex.Message
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub
End Class
