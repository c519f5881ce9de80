' Stand-in for the ZorgMail POP3 server (pop3 over TLS) that the Start tab of MeldaVik ZorgMail
' talks to. It serves the raw messages (one file each) in a folder to one user and answers exactly
' the commands the program sends: USER, PASS, STAT, UIDL, RETR, DELE and QUIT. Files marked with
' DELE are removed at QUIT.
'
' Start: Pop3Server <folder> <user> <password> [port = 995] [host name = localhost]
' The TLS certificate for the host name is made on first start and kept as <host>.pfx (with
' <host>.cer to trust on Windows) in the working folder.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Serves every file in one folder as a POP3 message over TLS, one task per connection. Main fills
''' the shared fields and gets the certificate from LoadCertificate. Serve keeps the file list and
''' the set of deleted numbers for its own connection only.
''' </summary>
Module Program

    Private strFolder, strUser, strPassword As String

    Sub Main(astrArgs As String())
        If astrArgs.Length < 3 Then
            Console.Error.WriteLine("Pop3Server <folder> <user> <password> [port] [host name]")
            Environment.Exit(2)
        End If
        strFolder = Path.GetFullPath(astrArgs(0))
        strUser = astrArgs(1)
        strPassword = astrArgs(2)
        Dim intPort As Integer = If(astrArgs.Length > 3, CInt(astrArgs(3)), 995)
        Dim objCertificate As X509Certificate2 = LoadCertificate(If(astrArgs.Length > 4, astrArgs(4), "localhost"))

        Dim objListener As TcpListener = TcpListener.Create(intPort)
        objListener.Start()
        Console.WriteLine($"POP3 over TLS on port {intPort}, folder {strFolder}")
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Threading.Tasks.Task.Run(Sub() Serve(objClient, objCertificate))
        Loop
    End Sub

    Private Function LoadCertificate(strHost As String) As X509Certificate2
        Dim strPfx As String = strHost & ".pfx"
        If Not File.Exists(strPfx) Then
            Using objKey As RSA = RSA.Create(2048)
                Dim objRequest As New CertificateRequest("CN=" & strHost, objKey, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                Dim objNames As New SubjectAlternativeNameBuilder()
                objNames.AddDnsName(strHost)
                objRequest.CertificateExtensions.Add(objNames.Build())
                objRequest.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
                Using objCertificate As X509Certificate2 = objRequest.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(2))
                    File.WriteAllBytes(strPfx, objCertificate.Export(X509ContentType.Pfx))
                    File.WriteAllBytes(strHost & ".cer", objCertificate.Export(X509ContentType.Cert))
                End Using
            End Using
        End If
        Return X509CertificateLoader.LoadPkcs12FromFile(strPfx, Nothing)
    End Function

    Private Sub Serve(objClient As TcpClient, objCertificate As X509Certificate2)
        Try
            Using objStream As New SslStream(objClient.GetStream())
                objStream.AuthenticateAsServer(objCertificate)
                Dim objReader As New StreamReader(objStream, Encoding.ASCII)
                Dim Reply = Sub(strText As String)
                                Dim abytText As Byte() = Encoding.UTF8.GetBytes(strText & vbCrLf)
                                objStream.Write(abytText, 0, abytText.Length)
                            End Sub
                Reply("+OK ZorgMail POP3 stand-in ready")

                Dim strGivenUser As String = Nothing
                Dim astrFiles As String() = Nothing
                Dim objDeleted As New HashSet(Of Integer)
                Do
                    Dim strLine As String = objReader.ReadLine()
                    If strLine Is Nothing Then Exit Do
                    Dim astrParts As String() = strLine.Split(New Char() {" "c}, 2)
                    Dim strArgument As String = If(astrParts.Length > 1, astrParts(1).Trim(), "")
                    Dim intNumber As Integer = 0
                    Dim blnValid As Boolean = astrFiles IsNot Nothing AndAlso Integer.TryParse(strArgument, intNumber) AndAlso
                        intNumber >= 1 AndAlso intNumber <= astrFiles.Length AndAlso Not objDeleted.Contains(intNumber)

                    Select Case astrParts(0).ToUpperInvariant()
                        Case "USER"
                            strGivenUser = strArgument
                            Reply("+OK")
                        Case "PASS"
                            If astrFiles Is Nothing AndAlso strGivenUser = strUser AndAlso strArgument = strPassword Then
                                astrFiles = Directory.GetFiles(strFolder).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
                                Reply($"+OK {astrFiles.Length} messages")
                            Else
                                Reply("-ERR invalid user or password")
                            End If
                        Case "STAT"
                            If astrFiles Is Nothing Then Reply("-ERR not logged in") : Continue Do
                            Dim aintLive = Enumerable.Range(1, astrFiles.Length).Where(Function(i) Not objDeleted.Contains(i))
                            ' STAT reports each file's size on disk. POP3 counts the octets as
                            ' sent with CRLF line ends, so the two differ for a file that has bare
                            ' LF line ends.
                            Reply($"+OK {aintLive.Count()} {aintLive.Sum(Function(i) New FileInfo(astrFiles(i - 1)).Length)}")
                        ' Any argument is ignored and the whole list is sent. In POP3, UIDL with a
                        ' message number answers for that message alone on the +OK line.
                        Case "UIDL"
                            If astrFiles Is Nothing Then Reply("-ERR not logged in") : Continue Do
                            Reply("+OK")
                            For i As Integer = 1 To astrFiles.Length
                                If Not objDeleted.Contains(i) Then Reply($"{i} {UniqueId(astrFiles(i - 1))}")
                            Next
                            Reply(".")
                        Case "RETR"
                            If Not blnValid Then Reply("-ERR no such message") : Continue Do
                            Dim astrLines As String() = File.ReadAllText(astrFiles(intNumber - 1)).Replace(vbCrLf, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10))
                            Reply("+OK")
                            For Each strText As String In astrLines
                                Reply(If(strText.StartsWith("."), "." & strText, strText))
                            Next
                            Reply(".")
                        Case "DELE"
                            If Not blnValid Then Reply("-ERR no such message") : Continue Do
                            objDeleted.Add(intNumber)
                            Reply("+OK marked for deletion")
                        Case "QUIT"
                            For Each i As Integer In objDeleted
                                File.Delete(astrFiles(i - 1))
                            Next
                            Reply("+OK bye")
                            Exit Do
                        ' LIST, TOP, NOOP and RSET, which the POP3 standard defines, get this
                        ' error here.
                        Case Else
                            Reply("-ERR unknown command")
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        Finally
            objClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Stable per file: the hex SHA-1 of its name.
    ''' </summary>
    Private Function UniqueId(strFile As String) As String
        Return Convert.ToHexString(SHA1.HashData(Encoding.UTF8.GetBytes(Path.GetFileName(strFile))))
    End Function

End Module
