' Stand-in for Rebex.Mime.Headers: mail addresses, their lists, header dates, content types and the
' header fields of a message, as the engine's mail code reads and writes them. Each wraps MimeKit's
' own type (MailboxAddress, InternetAddressList, Header).
Imports System.Collections.Generic
Imports System.Linq
Imports MimeKit
Imports MimeKit.Utils

Namespace Rebex.Mime.Headers

    Public Class MailAddress

        Friend ReadOnly Mailbox As MailboxAddress

        Public Sub New(address As String, displayName As String)
            Mailbox = New MailboxAddress(displayName, address)
        End Sub

        Friend Sub New(mailbox As MailboxAddress)
            Me.Mailbox = mailbox
        End Sub

        Public ReadOnly Property Address As String
            Get
                Return Mailbox.Address
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return If(Mailbox.Name, "")
            End Get
        End Property

        ''' <summary>"Name" &lt;address&gt;, or the bare address where there is no name.</summary>
        Public Overrides Function ToString() As String
            Return Mailbox.ToString()
        End Function

    End Class

    ''' <summary>A list of addresses: one made with New stands alone; one read from a message is that
    ''' message's own list, so what is added to it goes into the message.</summary>
    Public Class MailAddressCollection
        Implements IEnumerable(Of MailAddress)

        Friend ReadOnly List As InternetAddressList

        Public Sub New()
            List = New InternetAddressList()
        End Sub

        Friend Sub New(list As InternetAddressList)
            Me.List = list
        End Sub

        Public Sub Add(address As MailAddress)
            List.Add(address.Mailbox)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Mailboxes.Count()
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As MailAddress
            Get
                Return New MailAddress(List.Mailboxes.ElementAt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of MailAddress) Implements IEnumerable(Of MailAddress).GetEnumerator
            Return List.Mailboxes.Select(Function(m) New MailAddress(m)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>The addresses joined with ", ".</summary>
        Public Overrides Function ToString() As String
            Return String.Join(", ", Me.Select(Function(a) a.ToString()))
        End Function

    End Class

    ''' <summary>A date of a mail header, with its own offset.</summary>
    Public Class MailDateTime

        Private ReadOnly m_value As DateTimeOffset

        Friend Sub New(value As DateTimeOffset)
            m_value = value
        End Sub

        Public ReadOnly Property LocalTime As DateTime
            Get
                Return m_value.LocalDateTime
            End Get
        End Property

        Public ReadOnly Property UniversalTime As DateTime
            Get
                Return m_value.UtcDateTime
            End Get
        End Property

        ''' <summary>The date of a header value (RFC 5322 form), or Nothing where there is none.</summary>
        Friend Shared Function Parse(text As String) As MailDateTime
            Dim value As DateTimeOffset
            If text IsNot Nothing AndAlso DateUtils.TryParse(text, value) Then Return New MailDateTime(value)
            Return Nothing
        End Function

        ''' <summary>The date of the newest (topmost) Received header, or Nothing.</summary>
        Friend Shared Function FromReceived(headers As HeaderList) As MailDateTime
            Dim received As Header = headers.FirstOrDefault(Function(h) h.Id = HeaderId.Received)
            If received Is Nothing Then Return Nothing
            Dim n As Integer = received.Value.LastIndexOf(";"c)
            Return If(n < 0, Nothing, Parse(received.Value.Substring(n + 1)))
        End Function

    End Class

    Public Class ContentType

        Friend Sub New(mediaType As String)
            Me.MediaType = mediaType
        End Sub

        ''' <summary>Type and subtype in lower case, e.g. "text/html".</summary>
        Public ReadOnly Property MediaType As String

    End Class

    ''' <summary>One header field: its name, its text as written, and its value (a MailDateTime for a
    ''' date header, else the decoded text).</summary>
    Public Class MimeHeader

        Private ReadOnly m_header As Header

        Friend Sub New(header As Header)
            m_header = header
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_header.Field
            End Get
        End Property

        Public ReadOnly Property Raw As String
            Get
                Return System.Text.Encoding.UTF8.GetString(m_header.RawValue).Replace(vbCrLf, "").Replace(vbLf, "").Trim()
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Select Case m_header.Id
                    Case HeaderId.Date, HeaderId.ResentDate
                        Return MailDateTime.Parse(m_header.Value)
                    Case Else
                        Return m_header.Value
                End Select
            End Get
        End Property

    End Class

    ''' <summary>The header fields of a message, in order; Clear removes them all from the message.</summary>
    Public Class MimeHeaderCollection
        Implements IEnumerable(Of MimeHeader)

        Private ReadOnly m_headers As HeaderList

        Friend Sub New(headers As HeaderList)
            m_headers = headers
        End Sub

        Public Sub Clear()
            m_headers.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of MimeHeader) Implements IEnumerable(Of MimeHeader).GetEnumerator
            Return m_headers.Select(Function(h) New MimeHeader(h)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
