Imports System.IO
Imports System.Text
Imports SyteNo.Request

''' <summary>
''' Drives Request.EmailMessage as the program does: m_SourceCode and m_UniqueID set, DecodeMail(False)
''' called, the members read; attachments copied and saved as the message grids do.
''' </summary>
Public Class EmailMessageTests

    ''' <summary>
    ''' Joins the lines with CRLF and sets a unique ID before DecodeMail runs, so each test starts
    ''' from the raw source text alone.
    ''' </summary>
    Private Shared Function Decode(ParamArray astrLines As String()) As EmailMessage
        Dim objMessage As New EmailMessage
        objMessage.m_SourceCode = String.Join(vbCrLf, astrLines)
        objMessage.m_UniqueID = "1"
        objMessage.DecodeMail(False)
        Return objMessage
    End Function

    ''' <summary>
    ''' Copy as MainWindow.19 makes it before the attachments grid opens it.
    ''' </summary>
    Private Shared Function SaveCopy(ByVal objAttachment As MailAttachment) As Byte()
        ' Only the file name, content, transfer encoding and content ID are copied, so SaveToFile
        ' must produce the right bytes from these four fields alone.
        Dim objCopy As New MailAttachment With {.FileName = objAttachment.FileName, .Content = objAttachment.Content,
            .m_TransEncoding = objAttachment.ContentTransferEncoding, .m_ContentID = objAttachment.m_ContentID}
        ' The GUID prefix gives each call its own file while keeping the attachment's name and
        ' extension at the end of the path.
        Dim strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & objCopy.FileName)
        Try
            ' This text is longer than either saved attachment. The byte comparison therefore also
            ' proves that SaveToFile replaces the old content, since leftover trailing bytes would
            ' make it fail.
            File.WriteAllText(strPath, "oude inhoud die overschreven wordt")
            objCopy.SaveToFile(strPath)
            Return File.ReadAllBytes(strPath)
        Finally
            ' The temp file is removed even when SaveToFile or the read throws.
            File.Delete(strPath)
        End Try
    End Function

    <Fact>
    Public Sub MultipartMessage_DecodesHeadersBodiesInlineImageAndAttachments()
        ' Nests related inside alternative inside mixed, with encoded-word headers in two
        ' charsets. One decode thus covers header decoding, picking both bodies, an inline image
        ' and two attachments with different transfer encodings.
        Dim objMessage As EmailMessage = Decode(
            "From: =?utf-8?Q?Jan_J=C3=A9nsen?= <jan@zorgmail.nl>",
            "To: praktijk@zorgmail.nl",
            "Cc: kopie@zorgmail.nl",
            "Subject: =?iso-8859-1?Q?Verwijzing_pati=EBnt?=",
            "Date: Tue, 15 Dec 2026 10:30:00 +0000",
            "X-Priority: 1",
            "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""mixed""",
            "",
            "--mixed",
            "Content-Type: multipart/alternative; boundary=""alt""",
            "",
            "--alt",
            "Content-Type: text/plain; charset=utf-8",
            "",
            "Geachte collega,",
            "--alt",
            "Content-Type: multipart/related; boundary=""rel""",
            "",
            "--rel",
            "Content-Type: text/html; charset=utf-8",
            "",
            "<p>Geachte collega,</p><img src=""cid:logo@zorgmail"">",
            "--rel",
            "Content-Type: image/png",
            "Content-Transfer-Encoding: base64",
            "Content-ID: <logo@zorgmail>",
            "",
            "iVBORw0KGgo=",
            "--rel--",
            "--alt--",
            "--mixed",
            "Content-Type: application/pdf; name=""brief.pdf""",
            "Content-Disposition: attachment; filename=""brief.pdf""",
            "Content-Transfer-Encoding: base64",
            "",
            "JVBERi0xLjQK",
            "--mixed",
            "Content-Type: text/plain; charset=utf-8; name=""notitie.txt""",
            "Content-Disposition: attachment; filename=""notitie.txt""",
            "Content-Transfer-Encoding: quoted-printable",
            "",
            "Caf=C3=A9 om 10=3D30",
            "--mixed--")

        Assert.Equal("""Jan Jénsen"" <jan@zorgmail.nl>", objMessage.From)
        Assert.Equal("praktijk@zorgmail.nl", objMessage.To)
        Assert.Equal("kopie@zorgmail.nl", objMessage.Cc)
        Assert.Equal("Verwijzing patiënt", objMessage.Subject)
        ' The header time is UTC and is compared as local time of the same instant, so the test
        ' passes in any time zone.
        Assert.Equal(New DateTimeOffset(2026, 12, 15, 10, 30, 0, TimeSpan.Zero).LocalDateTime, objMessage.Date)
        Assert.Equal(EmailMessage.MailPriority.High, objMessage.Priority)
        ' The text part is followed directly by a boundary line, so any line break kept before it
        ' is trimmed off.
        Assert.Equal("Geachte collega,", objMessage.Body.TrimEnd())
        Assert.Contains("cid:logo@zorgmail", objMessage.BodyHTML)
        ' The inline image counts as an attachment and is expected first, in source order, ahead
        ' of the two parts with an attachment disposition.
        Assert.Equal(3, objMessage.Attachments.Count)

        Dim objInline As MailAttachment = objMessage.Attachments(0)
        Assert.Equal("logo@zorgmail", objInline.m_ContentID)
        Assert.True(objMessage.BodyHTML.IndexOf(objInline.m_ContentID) > -1)
        ' The image part gives no file name, so only the extension, which must follow from
        ' image/png, is checked.
        Assert.Equal(".png", Path.GetExtension(objInline.FileName))

        Dim objPdf As MailAttachment = objMessage.Attachments(1)
        Assert.Equal("brief.pdf", objPdf.FileName)
        Assert.Null(objPdf.m_ContentID)
        Assert.Equal("base64", objPdf.ContentTransferEncoding)
        ' Content keeps the base64 text as received, while SaveCopy on the next line must yield
        ' the decoded bytes.
        Assert.Equal("%PDF-1.4" & vbLf, Encoding.ASCII.GetString(Convert.FromBase64String(objPdf.Content)))
        Assert.Equal(Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf), SaveCopy(objPdf))

        Dim objNote As MailAttachment = objMessage.Attachments(2)
        Assert.Equal("notitie.txt", objNote.FileName)
        ' Quoted-printable =C3=A9 is the UTF-8 encoding of é and =3D an equals sign, so the saved
        ' file, read as UTF-8, must give the decoded sentence.
        Assert.Equal("Café om 10=30", Encoding.UTF8.GetString(SaveCopy(objNote)).TrimEnd())
    End Sub

    ''' <summary>
    ''' One priority header per row. A message with no priority header gives Normal. X-Priority 5
    ''' gives Low despite its trailing comment. A lowercase Importance value still gives High.
    ''' </summary>
    <Theory>
    <InlineData("X-Mailer: MeldaVik", EmailMessage.MailPriority.Normal)>
    <InlineData("X-Priority: 5 (Lowest)", EmailMessage.MailPriority.Low)>
    <InlineData("Importance: high", EmailMessage.MailPriority.High)>
    Public Sub TextOnlyMessage_HasNoHtmlBodyAndTakesPriorityFromItsHeaders(ByVal strHeader As String, ByVal enmExpected As EmailMessage.MailPriority)
        Dim objMessage As EmailMessage = Decode(
            "From: jan@zorgmail.nl",
            "To: praktijk@zorgmail.nl",
            "Subject: Alleen tekst",
            strHeader,
            "Content-Type: text/plain; charset=us-ascii",
            "",
            "Alleen tekst.")

        Assert.Equal("jan@zorgmail.nl", objMessage.From)
        Assert.Equal("Alleen tekst.", objMessage.Body.TrimEnd())
        ' A message that is only text/plain leaves BodyHTML Nothing, not an empty string.
        Assert.Null(objMessage.BodyHTML)
        Assert.Empty(objMessage.Attachments)
        Assert.Equal(enmExpected, objMessage.Priority)
    End Sub

    <Fact>
    Public Sub Bounce_NamesTheReturnedMessageAsEml()
        ' The returned message arrives as a message/rfc822 part with no file name of its own, so
        ' the decoder has to name it.
        Dim objMessage As EmailMessage = Decode(
            "From: Mail Delivery System <mailer-daemon@zorgmail.nl>",
            "To: praktijk@zorgmail.nl",
            "Subject: Onbestelbaar",
            "MIME-Version: 1.0",
            "Content-Type: multipart/report; report-type=delivery-status; boundary=""b""",
            "",
            "--b",
            "Content-Type: text/plain",
            "",
            "Het bericht kon niet worden afgeleverd.",
            "--b",
            "Content-Type: message/delivery-status",
            "",
            "Reporting-MTA: dns; zorgmail.nl",
            "",
            "Final-Recipient: rfc822; onbekend@zorgmail.nl",
            "Action: failed",
            "Status: 5.1.1",
            "--b",
            "Content-Type: message/rfc822",
            "",
            "From: praktijk@zorgmail.nl",
            "To: onbekend@zorgmail.nl",
            "Subject: Verwijzing",
            "",
            "Tekst.",
            "--b--")

        ' At least one attachment must carry .eml in its name.
        Assert.Contains(objMessage.Attachments, Function(a) InStr(a.FileName, ".eml") > 0)
        ' Splitting on invalid file-name characters and joining with underscores must give each
        ' name back unchanged. This holds only when no name contains such a character, so every
        ' name can be saved as it stands.
        Assert.All(objMessage.Attachments, Sub(a) Assert.Equal(a.FileName, String.Join("_", a.FileName.Split(Path.GetInvalidFileNameChars()))))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("")>
    Public Sub EmptySource_LeavesFieldsEmptyWithoutThrowing(ByVal strSource As String)
        ' Sets the fields directly instead of through Decode, because String.Join would turn
        ' Nothing into an empty string and the Nothing case would never be tested.
        Dim objMessage As New EmailMessage With {.m_SourceCode = strSource, .m_UniqueID = "1"}

        objMessage.DecodeMail(False)

        ' From and To must come back as empty strings, not Nothing, even when there was no source.
        Assert.Equal("", objMessage.From)
        Assert.Equal("", objMessage.To)
        Assert.Null(objMessage.BodyHTML)
        Assert.Empty(objMessage.Attachments)
    End Sub

End Class
