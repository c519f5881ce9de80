' Holds one e-mail message for display in a WPF list and computes display values from a few stored
' fields. Priority feeds the priority icon and label, AttachmentAantal feeds the attachment count
' text and tooltip, IsAttachment drives the attachment icon and visibility, and EMailDate gives
' the formatted date. The computed properties are read-only in effect: their setters discard the
' value, or in one case store it elsewhere, so the getters always re-derive from the stored
' fields.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Request
Public Class Bericht
    Public Property NotDelivered As Boolean
    Public Property NotDelivered_Text As String
    Public Property BerichtNummer As Integer
    Public Property AttachmentAantal As Integer

    Public Property BerichtID As String

    Public Property Van As String
    Public Property Aan As String
    Public Property Onderwerp As String
    Public Property Attachment As String
    Public Property EMailDate As Date
    Public Property Body As String
    Public Property BodyHTML As String
    Public Property Mail_Raw As String
    Public Property Gelezen As Boolean
    Public Property Bestandsnaam As String
    Public Property Cc As String
    Public Property Priority As EmailMessage.MailPriority
    Public Property IsVisible As Visibility
    ''' <summary>
    ''' Child attachment records for this message; nothing here creates or fills the collection, so
    ''' it stays Nothing until assigned.
    ''' </summary>
    Public Property Attachments As Collections.ObjectModel.ObservableCollection(Of Bericht_Attachment)

    ' ========== BEGIN Attachment ===================================
    Public Property AttachmentAantalAsString As String
        Get
            ' Only counts above one take the Dutch plural, so 3 gives "3 bijvoegsels" while both 1
            ' and 0 give the singular form, e.g. "0 bijvoegsel".
            If AttachmentAantal > 1 Then
                Return AttachmentAantal.ToString & " bijvoegsels"
            Else
                Return AttachmentAantal.ToString & " bijvoegsel"
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    Public Property AttachmentAantalAsTooltip As String
        Get
            ' The multi-attachment tooltip embeds the count and spans three lines through
            ' Environment.NewLine; a count of 0 or 1 gets the single-attachment text.
            If AttachmentAantal > 1 Then
                Return $"Klik op het icoon om de {AttachmentAantal.ToString} bijvoegsels direct na elkaar te openen" & Environment.NewLine & "- of -" & Environment.NewLine & "open de e-mail en klik rechtsonder op het gewenste bijvoegsel om te openen"
            Else
                Return "Klik op het icoon om het bijvoegsel te openen"
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property ImageTypePriority As ImageSource
        Get
            Dim myImage As ImageSource
            ' Low maps to the low icon and Normal to the medium icon; every other priority value,
            ' not just High, falls through to the high icon.
            If Priority = EmailMessage.MailPriority.Low Then
                myImage = _PriorityImage_Low
            ElseIf Priority = EmailMessage.MailPriority.Normal Then
                myImage = _PriorityImage_Medium
            Else
                myImage = _PriorityImage_High
            End If
            Return myImage
        End Get
        Set(ByVal value As ImageSource)

        End Set
    End Property
    Public Property TextPriority As String
        Get
            Dim myTextPriority As String
            ' Uses the same three-way split as ImageTypePriority, so the Dutch label always
            ' matches the icon.
            If Priority = EmailMessage.MailPriority.Low Then
                myTextPriority = "Laag"
            ElseIf Priority = EmailMessage.MailPriority.Normal Then
                myTextPriority = "Medium"
            Else
                myTextPriority = "Hoog"
            End If
            Return myTextPriority
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    ''' <summary>
    ''' These are instance fields, so each Bericht loads its own four bitmaps when constructed; the
    ''' relative URIs are resolved against the application's base location.
    ''' </summary>
    Private ReadOnly _AttachmentImage As ImageSource = New BitmapImage(New Uri("Images/mail_attachment_32.png", UriKind.Relative))
    Private ReadOnly _PriorityImage_Low As ImageSource = New BitmapImage(New Uri("Images/priority_low_32.png", UriKind.Relative))
    Private ReadOnly _PriorityImage_Medium As ImageSource = New BitmapImage(New Uri("Images/priority_medium_32.png", UriKind.Relative))
    Private ReadOnly _PriorityImage_High As ImageSource = New BitmapImage(New Uri("Images/priority_high_32.png", UriKind.Relative))

    ''' <summary>
    ''' Returns Hidden rather than Collapsed, so the attachment column keeps its space when there is
    ''' no attachment.
    ''' </summary>
    Public Property AttachmentVisible As Visibility
        Get
            If _IsAttachment Then
                Return Visibility.Visible
            Else
                Return Visibility.Hidden
            End If
        End Get
        Set(ByVal value As Visibility)
            ' The value goes into IsVisible, but the getter reads only _IsAttachment, so assigning
            ' here does not change what this property returns.
            IsVisible = value
        End Set
    End Property
    Public Property ImageTypeAttachment As ImageSource
        Get
            If _IsAttachment Then
                Return _AttachmentImage
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As ImageSource)

        End Set
    End Property
    Private _IsAttachment As Boolean
    Public Property IsAttachment As Boolean
        Get
            Return _IsAttachment
        End Get
        Set(ByVal value As Boolean)
            _IsAttachment = value
        End Set
    End Property

    Public Property FormattedEMailDate As String
        Get
            ' Day and month are zero-padded and HH gives 24-hour time; the "/" in the format
            ' string is replaced by the current culture's date separator.
            Return Format(EMailDate, "dd/MM/yyyy HH:mm")
        End Get
        Set(ByVal value As String)
        End Set
    End Property

End Class
End Namespace
