''' <summary>
''' Un serveur FTP des paramètres : adresse (ftp://hôte:port), utilisateur, mot de passe
''' </summary>
Public Class FTPServer
    Public Address As String
    Public User As String
    Public Password As String

    ''' <summary>
    ''' Envoie chaque fichier sous son propre nom. En sortie : une ligne par fichier, ou l'erreur
    ''' </summary>
    Public Function Upload(ByVal files As List(Of String), ByRef result As String) As Boolean
        result = ""
        Try
            For Each f As String In files
                ' Only the file name is kept, so local folders are dropped and two paths with the
                ' same file name would target the same remote file.
                Dim rq As Net.FtpWebRequest = Request(IO.Path.GetFileName(f), Net.WebRequestMethods.Ftp.UploadFile)
                Using s As IO.Stream = rq.GetRequestStream(), fs As IO.FileStream = IO.File.OpenRead(f)
                    fs.CopyTo(s)
                End Using
                ' The Using above closes the request stream first, which ends the upload;
                ' GetResponse then raises any server error as an exception.
                rq.GetResponse().Close()
                result &= String.Format("{0} envoyé{1}", f, vbNewLine)
            Next
            Return True
        Catch ex As Exception
            ' The loop stops at the first failure: result keeps one line per file already sent,
            ' then the message, and those earlier uploads stay on the server.
            result &= ex.Message & vbNewLine
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ecrit le fichier distant remote dans le fichier local
    ''' </summary>
    Public Function Download(ByVal remote As String, ByVal local As String, ByRef result As String) As Boolean
        Try
            ' Using resources open left to right, so the local file is created or truncated only
            ' after the server has answered.
            Using resp As Net.WebResponse = Request(remote, Net.WebRequestMethods.Ftp.DownloadFile).GetResponse(),
                  s As IO.Stream = resp.GetResponseStream(), fs As IO.FileStream = IO.File.Create(local)
                s.CopyTo(fs)
            End Using
            ' Unlike Upload, result is replaced here, not appended to.
            result = String.Format("{0} reçu{1}", remote, vbNewLine)
            Return True
        Catch ex As Exception
            result = ex.Message & vbNewLine
            Return False
        End Try
    End Function

    Private Function Request(ByVal remote As String, ByVal method As String) As Net.FtpWebRequest
        Dim rq As Net.FtpWebRequest = Net.WebRequest.Create(Address & "/" & remote)
        rq.Method = method
        rq.Credentials = New Net.NetworkCredential(User, Password)
        Return rq
    End Function
End Class

Public Class SplioFTP
    ''' <summary>
    ''' Both wrappers read their server from def.gConfig, so LoadSettings must run first; a null
    ''' config throws here, outside the Try in FTPServer, and reaches the caller.
    ''' </summary>
    Public Shared Function Upload(ByVal files As List(Of String), ByRef result As String) As Boolean
        Return def.gConfig.SplioFTP.Upload(files, result)
    End Function

    Public Shared Function Download(ByVal remote As String, ByVal local As String, ByRef result As String) As Boolean
        Return def.gConfig.SplioFTP.Download(remote, local, result)
    End Function
End Class

Public Class PrestaShopFTP
    Public Shared Function Download(ByVal remote As String, ByVal local As String, ByRef result As String) As Boolean
        Return def.gConfig.PrestaShopFTP.Download(remote, local, result)
    End Function
End Class
