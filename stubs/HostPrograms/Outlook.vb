' Stand-in for Microsoft Outlook's automation server (ProgId "Outlook.Application"), for the Outlook
' helper that 006_CaldaZa's CDIHelper creates (COutlookHelper, which the first commit does not hold):
' Session/GetNamespace("MAPI").OpenSharedItem and CreateItemFromTemplate, a mail item's Subject,
' SenderName, To, CC, SentOn, Body, Attachments, SaveAs, PrintOut and Close, and Quit. A .eml file's
' headers and body are read as text (attachments are not unpacked); other items (.msg) show their file
' name as the subject and have no body.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace HostPrograms.Outlook

    <ProgId("Outlook.Application")>
    Public Class Application
        Public ReadOnly Property Session As [NameSpace]
        ''' <summary>
        ''' Version is fixed at "16.0" in this stub, whereas Outlook reports the installed version.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()

        Public Sub New()
            Session = New [NameSpace] With {.App = Me}
        End Sub

        ''' <summary>
        ''' The Type argument is ignored here; Outlook accepts only "MAPI".
        ''' </summary>
        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return Session
        End Function

        Public Function CreateItemFromTemplate(ByVal TemplatePath As String, Optional ByVal InFolder As Object = Nothing) As MailItem
            Return New MailItem(Me, HostFile.Open(TemplatePath, HostFile.E_FAIL))
        End Function

        ''' <summary>
        ''' Quit does nothing in this stub, while Outlook's Quit closes Outlook.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class [NameSpace]
        Friend App As Application

        Public Function OpenSharedItem(ByVal Path As String) As MailItem
            Return New MailItem(App, HostFile.Open(Path, HostFile.E_FAIL))
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly m_App As Application
        Private ReadOnly m_File As HostFile
        Private ReadOnly m_Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Body As String = ""
        ''' <summary>
        ''' Attachments stays empty here even for a .eml file that carries attachments, unlike
        ''' Outlook, which lists the item's attachments.
        ''' </summary>
        Public ReadOnly Property Attachments As New Attachments()
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal app As Application, ByVal f As HostFile)
            m_App = app
            m_File = f
            If f.Extension = "eml" Then
                Dim parts = Regex.Split(f.Text, "\n\n", RegexOptions.None)
                For Each m As Match In Regex.Matches(Regex.Replace(parts(0), "\n[ \t]+", " "), "^([\w-]+):[ \t]*(.*)$", RegexOptions.Multiline)
                    m_Headers(m.Groups(1).Value) = m.Groups(2).Value.Trim()
                Next
                Body = String.Join(vbLf, parts.Skip(1))
            End If
        End Sub

        Private Function Header(ByVal sName As String) As String
            Return If(m_Headers.ContainsKey(sName), m_Headers(sName), "")
        End Function

        Public ReadOnly Property Subject As String
            Get
                Return If(m_Headers.ContainsKey("Subject"), Header("Subject"), Path.GetFileNameWithoutExtension(m_File.Path))
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return Header("From")
            End Get
        End Property

        Public ReadOnly Property [To] As String
            Get
                Return Header("To")
            End Get
        End Property

        Public ReadOnly Property CC As String
            Get
                Return Header("Cc")
            End Get
        End Property

        Public ReadOnly Property SentOn As Date
            Get
                Dim d As Date
                Return If(Date.TryParse(Regex.Replace(Header("Date"), "\s*\(.*\)$", ""), d), d, File.GetLastWriteTime(m_File.Path))
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                ' In this stub ReceivedTime is the same as SentOn, while Outlook keeps the time of
                ' receipt separately.
                Return SentOn
            End Get
        End Property

        Private Function Pages() As List(Of List(Of String))
            Dim lines = {"From: " & SenderName, "To: " & [To], "Cc: " & CC, "Subject: " & Subject, ""}.Concat(HostFile.Wrap(Body.Split(ChrW(10)))).ToList()
            Dim res As New List(Of List(Of String))
            For i = 0 To lines.Count - 1 Step HostFile.LinesPerPage
                res.Add(lines.Skip(i).Take(HostFile.LinesPerPage).ToList())
            Next
            Return res
        End Function

        ''' <summary>Type 0 olTXT, 1 olRTF, 3 olMSG (a copy), 4 olDoc (DOCX here), 5 olHTML, 10 olMHTML (HTML here); else by extension.</summary>
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            Dim sKind = HostOutput.KindOf(Path)
            Select Case CInt(If(Type, -1))
                Case 0 : sKind = "txt"
                Case 1 : sKind = "rtf"
                Case 3 : sKind = m_File.Extension
                Case 4 : sKind = "docx"
                Case 5, 10 : sKind = "html"
            End Select
            HostOutput.Save(m_File, Pages(), Nothing, Path, sKind, 612, 792, "Outlook")
        End Sub

        Public Sub PrintOut()
            Dim all = Pages()
            HostOutput.PrintPages(HostOutput.Labelled(m_File.Name, all, Enumerable.Range(1, all.Count)), m_App.ActivePrinter, 1, True, Subject)
        End Sub

        ''' <summary>SaveMode 1 olDiscard.</summary>
        Public Sub Close(ByVal SaveMode As Object)
        End Sub
    End Class

    Public Class Attachments
        Inherits List(Of Object)
    End Class

End Namespace
