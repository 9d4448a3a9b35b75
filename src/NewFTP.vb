''' <summary>
''' An FTP account on one host, with a current remote folder. Every call is one FtpWebRequest,
''' binary and passive. Remote paths run from the FTP root; "" is the root itself. The host may
''' carry ":port".
''' </summary>
Public Class NewFTP
    Private strServer As String
    Private strFolder As String
    Private objCredential As NetworkCredential

    Public Sub FtpWeb(ByVal Server As String, ByVal Folder As String, ByVal UserID As String, ByVal Password As String)
        strServer = Server
        strFolder = Folder.Trim("/"c)
        objCredential = New NetworkCredential(UserID, Password)
    End Sub

    ''' <summary>The names in the current folder that match Mask as Like does.</summary>
    Public Function GetFileList(ByVal Mask As String) As String()
        Dim objReader As New StreamReader(Request(strFolder & "/", WebRequestMethods.Ftp.ListDirectory).GetResponse().GetResponseStream())
        Dim strNames() As String = objReader.ReadToEnd().Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        objReader.Close()
        Return Array.FindAll(strNames, Function(strName) strName Like Mask)
    End Function

    ''' <summary>
    ''' Makes Folder current when it exists on the server: from the root when IsRoot is True, else
    ''' under the current folder. False, with the current folder kept, when it does not.
    ''' </summary>
    Public Function GotoDirectory(ByVal Folder As String, ByVal IsRoot As Boolean) As Boolean
        Dim strPath As String = Folder.Trim("/"c)
        If Not IsRoot Then strPath = (strFolder & "/" & strPath).Trim("/"c)
        Try
            Request(strPath & "/", WebRequestMethods.Ftp.ListDirectory).GetResponse().Close()
        Catch ex As WebException
            Return False
        End Try
        strFolder = strPath
        Return True
    End Function

    ''' <summary>Creates Folder, given from the root. False when the server refuses.</summary>
    Public Function MakeDir(ByVal Folder As String) As Boolean
        Try
            Request(Folder.Trim("/"c), WebRequestMethods.Ftp.MakeDirectory).GetResponse().Close()
        Catch ex As WebException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The current folder's file to LocalFolder &amp; FileName.</summary>
    Public Sub Download(ByVal LocalFolder As String, ByVal FileName As String)
        Using objResponse As WebResponse = Request(strFolder & "/" & FileName, WebRequestMethods.Ftp.DownloadFile).GetResponse(),
              objFile As New FileStream(LocalFolder & FileName, FileMode.Create)
            objResponse.GetResponseStream().CopyTo(objFile)
        End Using
    End Sub

    ''' <summary>The local file into the current folder, under its own name.</summary>
    Public Sub Upload(ByVal LocalPath As String)
        Dim objRequest As FtpWebRequest = Request(strFolder & "/" & LocalPath.Substring(LocalPath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1), WebRequestMethods.Ftp.UploadFile)
        Using objFile As FileStream = File.OpenRead(LocalPath), objStream As Stream = objRequest.GetRequestStream()
            objFile.CopyTo(objStream)
        End Using
        objRequest.GetResponse().Close()
    End Sub

    Public Sub Delete(ByVal FileName As String)
        Request(strFolder & "/" & FileName, WebRequestMethods.Ftp.DeleteFile).GetResponse().Close()
    End Sub

    Private Function Request(ByVal RemotePath As String, ByVal Method As String) As FtpWebRequest
        Dim objRequest As FtpWebRequest = CType(WebRequest.Create("ftp://" & strServer & "/" & RemotePath.TrimStart("/"c)), FtpWebRequest)
        objRequest.Method = Method
        objRequest.Credentials = objCredential
        objRequest.UseBinary = True
        objRequest.UsePassive = True
        Return objRequest
    End Function
End Class
