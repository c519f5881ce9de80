Imports MimeKit
Imports MimeKit.IO
Imports MimeKit.IO.Filters

Namespace Request
''' <summary>
''' One raw RFC 822/MIME message (m_SourceCode) decoded by MimeKit into the fields the program
''' shows. Every part that is not the text or HTML body ends up in Attachments.
''' </summary>
Public Class EmailMessage
    Public Enum MailPriority
        Low
        Normal
        High
    End Enum

    ''' <summary>
    ''' Latin-1 maps every byte to one character and back, so raw part content survives the
    ''' round trip through a String unchanged.
    ''' </summary>
    Friend Shared ReadOnly RawEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    Public m_SourceCode As String
    Public m_UniqueID As String

    Public Property From As String = String.Empty
    Public Property [To] As String = String.Empty
    Public Property Cc As String = String.Empty
    Public Property Subject As String = String.Empty
    Public Property Body As String = String.Empty
    ''' <summary>
    ''' Nothing when the message has no text/html part.
    ''' </summary>
    Public Property BodyHTML As String
    Public Property [Date] As Date
    Public Property Priority As MailPriority = MailPriority.Normal
    Public Property Attachments As New List(Of MailAttachment)

    ''' <summary>
    ''' Decodes m_SourceCode. Never throws: an empty or broken source leaves the fields empty and
    ''' gives False.
    ''' </summary>
    Public Function DecodeMail(ByVal blnHeadersOnly As Boolean) As Boolean
        Try
            If String.IsNullOrEmpty(m_SourceCode) Then Return False

            Dim objMessage As MimeMessage
            Using objStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(m_SourceCode))
                objMessage = MimeMessage.Load(objStream)
            End Using

            From = objMessage.From.ToString()
            [To] = objMessage.To.ToString()
            Cc = objMessage.Cc.ToString()
            Subject = If(objMessage.Subject, String.Empty)
            If objMessage.Date <> DateTimeOffset.MinValue Then [Date] = objMessage.Date.LocalDateTime

            If objMessage.XPriority < XMessagePriority.Normal OrElse objMessage.Importance = MessageImportance.High Then
                Priority = MailPriority.High
            ElseIf objMessage.XPriority > XMessagePriority.Normal OrElse objMessage.Importance = MessageImportance.Low Then
                Priority = MailPriority.Low
            End If

            Body = If(objMessage.TextBody, String.Empty)
            BodyHTML = objMessage.HtmlBody

            For Each objEntity As MimeEntity In objMessage.BodyParts
                Dim objText As TextPart = TryCast(objEntity, TextPart)
                If objText IsNot Nothing AndAlso Not objText.IsAttachment AndAlso (objText.IsPlain OrElse objText.IsHtml) Then Continue For
                Attachments.Add(New MailAttachment(objEntity, Attachments.Count + 1))
            Next
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>
''' One attachment or inline part. Content holds the part's body as transmitted (base64 text for a
''' base64 part); SaveToFile decodes it by m_TransEncoding.
''' </summary>
Public Class MailAttachment
    Public Property FileName As String
    Public m_Content As String
    Public m_TransEncoding As String
    ''' <summary>
    ''' The Content-ID without angle brackets, as it follows "cid:" in the HTML; Nothing when absent.
    ''' </summary>
    Public m_ContentID As String

    Public Sub New()
    End Sub

    Friend Sub New(ByVal objEntity As MimeEntity, ByVal intNumber As Integer)
        Dim objPart As MimePart = TryCast(objEntity, MimePart)
        FileName = If(objPart IsNot Nothing, objPart.FileName, objEntity.ContentDisposition?.FileName)
        If String.IsNullOrEmpty(objEntity.ContentId) = False Then m_ContentID = objEntity.ContentId
        m_TransEncoding = If(objEntity.Headers.Item(HeaderId.ContentTransferEncoding), "7bit").Trim()

        Using objStream As New System.IO.MemoryStream()
            If objPart IsNot Nothing Then
                objPart.Content?.WriteTo(objStream)
            ElseIf TypeOf objEntity Is MessagePart Then
                CType(objEntity, MessagePart).Message?.WriteTo(objStream)
            End If
            m_Content = EmailMessage.RawEncoding.GetString(objStream.ToArray())
        End Using

        If TypeOf objEntity Is MessagePart Then
            If String.IsNullOrEmpty(FileName) Then FileName = "Bericht" & intNumber
            If Not FileName.EndsWith(".eml", StringComparison.OrdinalIgnoreCase) Then FileName &= ".eml"
        ElseIf String.IsNullOrEmpty(FileName) Then
            Dim strExtension As String = Nothing
            If Not MimeTypes.TryGetExtension(objEntity.ContentType.MimeType, strExtension) Then strExtension = ".dat"
            FileName = "Bijlage" & intNumber & strExtension
        End If
    End Sub

    Public Property Content As String
        Get
            Return m_Content
        End Get
        Set(ByVal value As String)
            m_Content = value
        End Set
    End Property

    Public ReadOnly Property ContentTransferEncoding As String
        Get
            Return m_TransEncoding
        End Get
    End Property

    ''' <summary>
    ''' Writes the decoded content (base64, quoted-printable, else as is) to exactly strPath,
    ''' creating or overwriting it.
    ''' </summary>
    Public Sub SaveToFile(ByVal strPath As String)
        Dim bytContent As Byte() = EmailMessage.RawEncoding.GetBytes(If(m_Content, String.Empty))
        Using objFile As System.IO.FileStream = System.IO.File.Create(strPath), objFiltered As New FilteredStream(objFile)
            objFiltered.Add(DecoderFilter.Create(If(m_TransEncoding, "7bit")))
            objFiltered.Write(bytContent, 0, bytContent.Length)
            objFiltered.Flush()
        End Using
    End Sub
End Class
End Namespace
