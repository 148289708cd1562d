' Stand-in for the ActiveX Internet Transfer control (AxInetCtlsObjects.AxInet), which can't be
' had here. It keeps only the members UploadFTP calls and does their FTP work for real through
' System.Net.FtpWebRequest. Each Execute runs to its end before it returns, so StillExecuting is
' always False; each request is its own connection, so CLOSE has nothing to close.
Imports System.Net

Namespace Global.InetCtlsObjects
    Public Enum ProtocolConstants
        icUnknown = 0
        icFTP = 2
    End Enum
End Namespace

Namespace Global.AxInetCtlsObjects
    Public Class AxInet
        Public Protocol As InetCtlsObjects.ProtocolConstants
        Public RemoteHost As String
        Public RemotePort As Short
        Public UserName As String
        Public Password As String
        Public ResponseCode As Integer
        Public ResponseInfo As String
        Private CurrentDir As String = "/"

        Public ReadOnly Property StillExecuting() As Boolean
            Get
                Return False
            End Get
        End Property

        ' url and headers are not used: commands go to RemoteHost:RemotePort.
        ' operation is "CD path", "DELETE name", "PUT ""local"" remote" or "CLOSE".
        Public Sub Execute(ByVal url As String, ByVal operation As String, ByVal data As String, ByVal headers As String)
            ResponseCode = 0
            ResponseInfo = ""
            Dim verb As String = Split(operation, " ")(0).ToUpper
            Dim arg As String = Mid(operation, verb.Length + 2)
            Try
                Select Case verb
                    Case "CD"
                        Dim dir As String = "/" & arg.Trim("/"c) & "/"
                        If dir = "//" Then dir = "/"
                        ' ListDirectory sends CWD, so a missing folder fails here with 550.
                        Request(dir, WebRequestMethods.Ftp.ListDirectory).Close()
                        CurrentDir = dir
                    Case "DELETE"
                        Request(CurrentDir & arg, WebRequestMethods.Ftp.DeleteFile).Close()
                    Case "PUT"
                        Dim localFile As String = Split(arg, Chr(34))(1)
                        Dim remote As String = Mid(arg, localFile.Length + 4)
                        Dim req As FtpWebRequest = NewRequest(CurrentDir & remote, WebRequestMethods.Ftp.UploadFile)
                        Dim bytes() As Byte = IO.File.ReadAllBytes(localFile)
                        Using s As IO.Stream = req.GetRequestStream()
                            s.Write(bytes, 0, bytes.Length)
                        End Using
                        req.GetResponse().Close()
                    Case "CLOSE"
                        CurrentDir = "/"
                End Select
            Catch ex As WebException
                ' Under Mono a failed connection carries a response with code 0: no reply was had.
                Dim resp As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                If resp IsNot Nothing AndAlso resp.StatusCode <> FtpStatusCode.Undefined Then
                    ResponseCode = resp.StatusCode
                    ResponseInfo = resp.StatusDescription
                    resp.Close()
                Else
                    ResponseCode = -1
                    ResponseInfo = ex.Message
                End If
            Catch ex As Exception
                ResponseCode = -1
                ResponseInfo = ex.Message
            End Try
        End Sub

        Public Sub Cancel()
            ResponseCode = 0
            ResponseInfo = ""
        End Sub

        Private Function NewRequest(ByVal remotePath As String, ByVal method As String) As FtpWebRequest
            Dim req As FtpWebRequest = WebRequest.Create("ftp://" & RemoteHost & ":" & RemotePort & remotePath)
            req.Method = method
            req.Credentials = New NetworkCredential(UserName, Password)
            req.KeepAlive = False
            Return req
        End Function

        Private Function Request(ByVal remotePath As String, ByVal method As String) As WebResponse
            Return NewRequest(remotePath, method).GetResponse()
        End Function
    End Class
End Namespace
