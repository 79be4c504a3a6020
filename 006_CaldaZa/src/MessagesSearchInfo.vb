''' <summary>
''' Builds IMAP search criteria for order notification mails and reads the charset declared in a
''' file's text. Each derived class fills the inherited sName and parameters in its constructor.
''' Four of the five filter by sender; three of those also filter by subject, and all four filter by
''' arrival from tSince up to one day after the moment of construction. CSearchDataByRef instead
''' searches message bodies for a reference and leaves sName as Nothing. CMHTHelper turns a charset
''' name found in a file into one of the encoding numbers in Constants, returning -1 when the name
''' is not recognised.
''' </summary>
Public Class CMessagesSearchData
	Public sName As String = Nothing
	Public parameters() As Rebex.Net.ImapSearchParameter
End Class

Public Class CPayProMessagesSearchData
	Inherits CMessagesSearchData

	Public Sub New(ByVal tSince As Date)
		sName = "PayPro"
		' The upper bound of Arrived is one day after construction, so mail arriving later the
		' same day still falls inside the range; an object kept beyond that moment no longer
		' covers newer mail.
		parameters = New Rebex.Net.ImapSearchParameter() {Rebex.Net.ImapSearchParameter.From("paypro"), _
		 Rebex.Net.ImapSearchParameter.Subject("PayPro Order Notification"), Rebex.Net.ImapSearchParameter.Arrived( _
		  tSince, Date.Now.AddDays(1))}
	End Sub
End Class

Public Class CShareItMessagesSearchData
	Inherits CMessagesSearchData

	Public Sub New(ByVal tSince As Date)
		sName = "ShareIt"
		parameters = New Rebex.Net.ImapSearchParameter() {Rebex.Net.ImapSearchParameter.From("shareit"), _
		 Rebex.Net.ImapSearchParameter.Subject("Order No."), Rebex.Net.ImapSearchParameter.Arrived( _
		 tSince, Date.Now.AddDays(1))}
	End Sub
End Class

Public Class CAllSoftMessagesSearchData
	Inherits CMessagesSearchData

	Public Sub New(ByVal tSince As Date)
		sName = "AllSoft"
		parameters = New Rebex.Net.ImapSearchParameter() {Rebex.Net.ImapSearchParameter.From("allsoft"), _
		 Rebex.Net.ImapSearchParameter.Arrived( _
		 tSince, Date.Now.AddDays(1))}
	End Sub
End Class

Public Class CSearchDataByRef
	Inherits CMessagesSearchData

	Public Sub New(ByVal sRef As String)
		' Only the body is matched, with no sender, subject or date limit.
		parameters = New Rebex.Net.ImapSearchParameter() {Rebex.Net.ImapSearchParameter.Body(sRef)}
	End Sub
End Class

Public Class CMyCommerceMessagesSearchData
	Inherits CMessagesSearchData

	Public Sub New(ByVal tSince As Date)
		sName = "MyCommerce"
		parameters = New Rebex.Net.ImapSearchParameter() {Rebex.Net.ImapSearchParameter.From("MyCommerce"), _
		 Rebex.Net.ImapSearchParameter.Subject("Order No."), Rebex.Net.ImapSearchParameter.Arrived( _
		 tSince, Date.Now.AddDays(1))}
	End Sub
End Class

Public Class CMHTHelper

#Region ""

	Public Shared Function EncodingName2ID(ByVal sEnc As String) As Integer
		' Matching is case-insensitive through ToLower, so "UTF-8" and "utf-8" give the same
		' value.
		Select Case sEnc.ToLower
			Case "utf-8"
				Return Constants.msoEncodingUTF8
			Case "koi8-r"
				Return Constants.msoEncodingKOI8R
			Case "us-ascii"
				Return Constants.msoEncodingUSASCII
			Case "windows-1251"
				Return Constants.msoEncodingCyrillic
			Case "windows-1252"
				Return Constants.msoEncodingWestern
		End Select

		Return -1 'Returned value can be used to check for wrong encoding
	End Function

	Public Shared Function GetFileEncoding(ByVal sFile As String) As Integer
		' The whole file is read as text, and only the first occurrence of charset followed by a
		' quote is examined.
		Dim sContent As String = System.IO.File.ReadAllText(sFile)
		Dim chTrimCharsTemp As Char() = New Char() {Chr(34)}
		Dim sep As Char() = New Char() {Chr(13), ",", ";", ">", ")", "?"}
		Dim nPos1 As Integer = sContent.IndexOf("charset=" & Chr(34))
		' A file without this exact marker, including charset= with no quote after it, returns -1,
		' just as an unknown name does.
		If nPos1 < 0 Then
			Return -1
		End If

		sContent = sContent.Substring(nPos1 + ("charset=" & Chr(34)).Length)
		' For the text windows-1251"> the first separator is > at index 13, so the cut keeps
		' windows-1251" and Trim then removes the quote. The result, windows-1251, maps to 1251. A
		' quote is not a separator, which is why the Trim is needed.
		nPos1 = sContent.IndexOfAny(sep)
		sContent = sContent.Substring(0, nPos1)
		sContent = sContent.Trim(chTrimCharsTemp)

		Return EncodingName2ID(sContent)
	End Function

#End Region

End Class
