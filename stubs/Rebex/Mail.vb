' Stand-in for Rebex.Mail: a mail message that the engine loads from .eml/.emlx/.msg files, takes
' apart (bodies, attachments, inline resources, headers), changes and saves as MIME or as an Outlook
' .msg file, and that the IMAP, POP3 and SMTP clients fetch and send. MimeKit parses and writes the
' MIME; MsgKit converts between MIME and Outlook's .msg format.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Linq
Imports MimeKit
Imports MimeKit.Cryptography
Imports Rebex.Mime.Headers

Namespace Rebex.Mail

    Public Enum MailFormat
        Mime = 0
        OutlookMsg = 1
    End Enum

    ''' <summary>A text body of a message (text/plain or text/html).</summary>
    Public Class AlternateView

        Friend Text As String

        Friend Sub New(mediaType As String, text As String)
            ContentType = New Rebex.Mime.Headers.ContentType(mediaType)
            Me.Text = text
        End Sub

        Public ReadOnly Property ContentType As Rebex.Mime.Headers.ContentType

    End Class

    ''' <summary>A file attached to a message (an attached message is kept as its .eml bytes).</summary>
    Public Class Attachment

        Friend Content As Byte()
        Friend IsMessage As Boolean

        Public Sub New(path As String)
            Content = File.ReadAllBytes(path)
            DisplayName = System.IO.Path.GetFileName(path)
            MediaType = MimeTypes.GetMimeType(path)
        End Sub

        Friend Sub New(displayName As String, mediaType As String, content As Byte())
            Me.DisplayName = displayName
            Me.MediaType = mediaType
            Me.Content = content
        End Sub

        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property MediaType As String

        Public Sub Save(path As String)
            File.WriteAllBytes(path, Content)
        End Sub

        Public Function GetContentLength() As Long
            Return Content.LongLength
        End Function

    End Class

    ''' <summary>A part that the HTML body shows inline (an image by its Content-ID).</summary>
    Public Class LinkedResource

        Friend Content As Byte()
        Friend MediaType As String
        Friend ContentId As String

        Friend Sub New(fileName As String, mediaType As String, contentId As String, content As Byte())
            Me.FileName = fileName
            Me.MediaType = mediaType
            Me.ContentId = contentId
            Me.Content = content
        End Sub

        Public ReadOnly Property FileName As String

        Public Sub Save(path As String)
            File.WriteAllBytes(path, Content)
        End Sub

        Public Function GetContentLength() As Long
            Return Content.LongLength
        End Function

    End Class

    Public Class MailMessage

        ''' <summary>Holds the header fields (From, To, Subject, Date and the rest); its body is built
        ''' from the views, attachments and resources below when the message is written.</summary>
        Private m_message As MimeMessage = New MimeMessage()
        ''' <summary>A signed or encrypted body as it was read, written back unchanged while it stands.</summary>
        Private m_secured As MimeEntity

        Public Sub New()
        End Sub

        Friend Sub New(message As MimeMessage)
            Read(message)
        End Sub

        Public ReadOnly Property AlternateViews As New Collection(Of AlternateView)
        Public ReadOnly Property Attachments As New Collection(Of Attachment)
        Public ReadOnly Property Resources As New Collection(Of LinkedResource)

        ''' <summary>Reads a MIME (.eml), Apple Mail (.emlx) or Outlook (.msg) file.</summary>
        Public Sub Load(path As String)
            Dim data As Byte() = File.ReadAllBytes(path)
            Dim start As Integer = 0
            If data.Length >= 8 AndAlso data(0) = &HD0 AndAlso data(1) = &HCF AndAlso data(2) = &H11 AndAlso data(3) = &HE0 Then
                ' An Outlook .msg file (a compound file): MsgKit turns it into MIME.
                Using msg As New MemoryStream(data), eml As New MemoryStream()
                    MsgKit.Converter.ConvertMsgToEml(msg, eml)
                    data = eml.ToArray()
                End Using
            Else
                ' An .emlx file starts with a line that holds only the length of the message.
                While start < data.Length AndAlso Char.IsDigit(ChrW(data(start)))
                    start += 1
                End While
                start = If(start > 0 AndAlso start < data.Length AndAlso (data(start) = 10 OrElse data(start) = 13), start + If(data(start) = 13, 2, 1), 0)
            End If
            Using stream As New MemoryStream(data, start, data.Length - start)
                Read(MimeMessage.Load(stream))
            End Using
        End Sub

        ''' <summary>Writes the message as MIME (an .eml or .mht file).</summary>
        Public Sub Save(path As String)
            Save(path, MailFormat.Mime)
        End Sub

        Public Sub Save(path As String, format As MailFormat)
            Dim message As MimeMessage = ToMimeMessage()
            If format = MailFormat.OutlookMsg Then
                Using eml As New MemoryStream()
                    message.WriteTo(eml)
                    eml.Position = 0
                    Using msg As FileStream = File.Create(path)
                        MsgKit.Converter.ConvertEmlToMsg(eml, msg)
                    End Using
                End Using
            Else
                message.WriteTo(path)
            End If
        End Sub

        ''' <summary>A copy that shares nothing with this message.</summary>
        Public Function Clone() As MailMessage
            Using stream As New MemoryStream()
                ToMimeMessage().WriteTo(stream)
                stream.Position = 0
                Return New MailMessage(MimeMessage.Load(stream))
            End Using
        End Function

        Public Property Subject As String
            Get
                Return m_message.Subject
            End Get
            Set(value As String)
                m_message.Subject = value
            End Set
        End Property

        Public Property From As MailAddressCollection
            Get
                Return New MailAddressCollection(m_message.From)
            End Get
            Set(value As MailAddressCollection)
                SetList(m_message.From, value)
            End Set
        End Property

        Public Property [To] As MailAddressCollection
            Get
                Return New MailAddressCollection(m_message.To)
            End Get
            Set(value As MailAddressCollection)
                SetList(m_message.To, value)
            End Set
        End Property

        Public Property CC As MailAddressCollection
            Get
                Return New MailAddressCollection(m_message.Cc)
            End Get
            Set(value As MailAddressCollection)
                SetList(m_message.Cc, value)
            End Set
        End Property

        Public Property Bcc As MailAddressCollection
            Get
                Return New MailAddressCollection(m_message.Bcc)
            End Get
            Set(value As MailAddressCollection)
                SetList(m_message.Bcc, value)
            End Set
        End Property

        ''' <summary>The Date header, or Nothing where the message has none.</summary>
        Public ReadOnly Property [Date] As MailDateTime
            Get
                Return MailDateTime.Parse(m_message.Headers(HeaderId.Date))
            End Get
        End Property

        ''' <summary>When the last server took the message in (its newest Received header), or Nothing.</summary>
        Public ReadOnly Property ReceivedDate As MailDateTime
            Get
                Return MailDateTime.FromReceived(m_message.Headers)
            End Get
        End Property

        Public ReadOnly Property Headers As MimeHeaderCollection
            Get
                Return New MimeHeaderCollection(m_message.Headers)
            End Get
        End Property

        Public ReadOnly Property HasBodyText As Boolean
            Get
                Return FindView("text/plain") IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasBodyHtml As Boolean
            Get
                Return FindView("text/html") IsNot Nothing
            End Get
        End Property

        Public Property BodyText As String
            Get
                Return If(FindView("text/plain")?.Text, "")
            End Get
            Set(value As String)
                SetView("text/plain", value)
            End Set
        End Property

        Public Property BodyHtml As String
            Get
                Return If(FindView("text/html")?.Text, "")
            End Get
            Set(value As String)
                SetView("text/html", value)
            End Set
        End Property

        Public ReadOnly Property IsSigned As Boolean
            Get
                Return TypeOf m_secured Is MultipartSigned OrElse
                    (TypeOf m_secured Is ApplicationPkcs7Mime AndAlso DirectCast(m_secured, ApplicationPkcs7Mime).SecureMimeType = SecureMimeType.SignedData)
            End Get
        End Property

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Return TypeOf m_secured Is ApplicationPkcs7Mime AndAlso DirectCast(m_secured, ApplicationPkcs7Mime).SecureMimeType = SecureMimeType.EnvelopedData
            End Get
        End Property

        ''' <summary>No certificate with a private key is known here, so no message can be decrypted.</summary>
        Public ReadOnly Property CanDecrypt As Boolean
            Get
                ' In Rebex this reports whether a certificate with the private key for one of the
                ' recipients can be found, so there an encrypted message may be decryptable. Here
                ' it is always False, and Read leaves the views, attachments and resources of an
                ' encrypted message empty.
                Return False
            End Get
        End Property

        Public Sub Decrypt()
            ' This throws for every message, encrypted or not. Rebex instead decrypts an enveloped
            ' message with a matching certificate and private key that it finds.
            Throw New System.Security.Cryptography.CryptographicException("No certificate with a private key to decrypt this message is available.")
        End Sub

        ''' <summary>Drops the signature and keeps the signed content.</summary>
        Public Sub RemoveSignature()
            If IsSigned Then m_secured = Nothing
        End Sub

        ''' <summary>The message as MimeKit's, with a body built from this one's parts.</summary>
        Friend Function ToMimeMessage() As MimeMessage
            m_message.Body = If(m_secured, BuildBody())
            Return m_message
        End Function

        Private Sub Read(message As MimeMessage)
            m_message = message
            m_secured = Nothing
            AlternateViews.Clear()
            Attachments.Clear()
            Resources.Clear()
            Dim body As MimeEntity = message.Body
            If TypeOf body Is MultipartSigned Then
                m_secured = body
                body = DirectCast(body, MultipartSigned)(0)
            ElseIf TypeOf body Is ApplicationPkcs7Mime Then
                Dim pkcs7 As ApplicationPkcs7Mime = DirectCast(body, ApplicationPkcs7Mime)
                m_secured = body
                If pkcs7.SecureMimeType = SecureMimeType.SignedData Then
                    ' The content of an opaque signature; the signature is not checked.
                    Using context As New TemporarySecureMimeContext()
                        pkcs7.Verify(context, body)
                    End Using
                Else
                    body = Nothing
                End If
            End If
            If body IsNot Nothing Then Walk(body, False)
        End Sub

        Private Sub Walk(entity As MimeEntity, inRelated As Boolean)
            If TypeOf entity Is MultipartRelated Then
                Dim related As MultipartRelated = DirectCast(entity, MultipartRelated)
                Dim root As MimeEntity = related.Root
                If root IsNot Nothing Then Walk(root, False)
                For Each part As MimeEntity In related
                    If part IsNot root Then Walk(part, True)
                Next
            ElseIf TypeOf entity Is Multipart Then
                For Each part As MimeEntity In DirectCast(entity, Multipart)
                    Walk(part, inRelated)
                Next
            ElseIf TypeOf entity Is MessagePart Then
                Dim inner As MimeMessage = DirectCast(entity, MessagePart).Message
                Dim name As String = If(entity.ContentDisposition?.FileName, If(entity.ContentType.Name, If(inner?.Subject, "message") & ".eml"))
                Using stream As New MemoryStream()
                    inner?.WriteTo(stream)
                    Attachments.Add(New Attachment(name, entity.ContentType.MimeType.ToLowerInvariant(), stream.ToArray()) With {.IsMessage = True})
                End Using
            ElseIf TypeOf entity Is MimePart Then
                Dim part As MimePart = DirectCast(entity, MimePart)
                Dim mediaType As String = part.ContentType.MimeType.ToLowerInvariant()
                If Not part.IsAttachment AndAlso TypeOf part Is TextPart AndAlso (mediaType = "text/plain" OrElse mediaType = "text/html") AndAlso
                   FindView(mediaType) Is Nothing AndAlso Not inRelated Then
                    AlternateViews.Add(New AlternateView(mediaType, DirectCast(part, TextPart).Text))
                ElseIf Not part.IsAttachment AndAlso (inRelated OrElse part.ContentId IsNot Nothing) Then
                    Resources.Add(New LinkedResource(part.FileName, mediaType, part.ContentId, Decode(part)))
                Else
                    Attachments.Add(New Attachment(part.FileName, mediaType, Decode(part)))
                End If
            End If
        End Sub

        Private Shared Function Decode(part As MimePart) As Byte()
            Using stream As New MemoryStream()
                part.Content?.DecodeTo(stream)
                Return stream.ToArray()
            End Using
        End Function

        Private Function BuildBody() As MimeEntity
            Dim builder As New BodyBuilder()
            Dim text As AlternateView = FindView("text/plain")
            Dim html As AlternateView = FindView("text/html")
            If text IsNot Nothing Then builder.TextBody = text.Text
            If html IsNot Nothing Then
                builder.HtmlBody = html.Text
                For Each resource As LinkedResource In Resources
                    Dim part As MimeEntity = builder.LinkedResources.Add(If(resource.FileName, "resource"), resource.Content, MimeKit.ContentType.Parse(resource.MediaType))
                    If resource.ContentId IsNot Nothing Then part.ContentId = resource.ContentId
                    If resource.FileName Is Nothing Then DirectCast(part, MimePart).FileName = Nothing
                Next
            End If
            For Each attachment As Attachment In Attachments
                If attachment.IsMessage Then
                    Using stream As New MemoryStream(attachment.Content)
                        builder.Attachments.Add(New MessagePart() With {.Message = MimeMessage.Load(stream),
                            .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment) With {.FileName = attachment.DisplayName}})
                    End Using
                Else
                    builder.Attachments.Add(If(attachment.DisplayName, "attachment"), attachment.Content, MimeKit.ContentType.Parse(If(attachment.MediaType, "application/octet-stream")))
                End If
            Next
            If text Is Nothing AndAlso html Is Nothing AndAlso Attachments.Count = 0 Then builder.TextBody = ""
            Return builder.ToMessageBody()
        End Function

        Private Function FindView(mediaType As String) As AlternateView
            Return AlternateViews.FirstOrDefault(Function(v) v.ContentType.MediaType = mediaType)
        End Function

        Private Sub SetView(mediaType As String, text As String)
            Dim view As AlternateView = FindView(mediaType)
            If view Is Nothing Then
                AlternateViews.Add(New AlternateView(mediaType, text))
            Else
                view.Text = text
            End If
        End Sub

        Private Shared Sub SetList(list As InternetAddressList, value As MailAddressCollection)
            Dim items As InternetAddress() = If(value Is Nothing, New InternetAddress() {}, value.List.ToArray())
            list.Clear()
            list.AddRange(items)
        End Sub

    End Class

End Namespace
