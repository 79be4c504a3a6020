' Parses iCalendar text into calendars and their components, then renders each calendar's events
' as HTML tables and inserts them into an Aspose.Words document that is saved as PDF. ConvertFile
' drives the flow. It sets the license, and LoadICS cuts the file into VCALENDAR blocks. Each
' CCalendar splits its block on "BEGIN:" into typed items, and each item unfolds its lines into
' name/params/value feature records. GenerateDOC then asks ExportCalendarToHTML for the header
' fields and for the descriptions in two passes, and CVEvent.ExportItemToHTMLString turns each
' property into labelled table rows with dates shifted to local time. FillHelperInfo reports the
' ICS-to-PDF pairing that ConvertFile handles.
Imports Aspose.Words
Imports Aspose.Words.Saving
Imports Aspose.Words.Tables
Imports FCUtils
Imports ITaskProc

''' <summary>
''' Holds the log path and one-time license state for a converter instance; the nested classes model
''' the parsed calendar data.
''' </summary>
Public Class CVCalendar : Implements IDisposable
    ''' <summary>
    ''' One content line of a component, split as NAME;PARAM;PARAM:VALUE into the three fields
    ''' below.
    ''' </summary>
    Public Class CCalendarItemFeature
        Public m_sName As String = Nothing
        Public m_saParams As List(Of String) = Nothing
        Public m_sValue As String = Nothing

        ''' <summary>
        ''' DTSTART and DTEND split at the last colon, so a TZID parameter that itself contains a
        ''' colon stays in the name part. For example "DTSTART;TZID=UTC:20000101T090000" gives name
        ''' DTSTART, params [TZID=UTC] and value "20000101T090000".
        ''' </summary>
        Public Sub New(ByVal sRaw As String)
            If (Not String.IsNullOrEmpty(sRaw)) Then
                Dim sa() As String = Nothing
                If sRaw.StartsWith("DTSTART") Or sRaw.StartsWith("DTEND") Then
                    Dim n As Integer = sRaw.LastIndexOf(":")
                    If n > 0 Then
                        sa = New String() {sRaw.Substring(0, n), sRaw.Substring(n + 1)}
                    End If
                Else
                    ' Other properties split on every colon, and the loop below glues pieces after
                    ' the first back together with ':' so values such as mailto: URIs keep their
                    ' inner colons.
                    sa = sRaw.Split(New String() {":"}, StringSplitOptions.None)
                End If
                Dim sName As String = sa(0)
                ' With no colon, sa holds only the name and m_sValue stays Nothing.
                For i As Integer = 1 To sa.Count - 1
                    If i > 1 Then m_sValue += ":"
                    m_sValue += sa(i)
                Next
                ' Empty pieces are dropped. The first piece is the property name and the rest are
                ' its parameters; m_saParams stays Nothing when there are none.
                Dim saNameData() As String = sName.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                m_sName = saNameData(0)
                If saNameData.Count - 1 >= 1 Then
                    m_saParams = New List(Of String)
                    For j As Integer = 1 To saNameData.Count - 1
                        m_saParams.Add(New String(saNameData(j).ToCharArray()))
                    Next
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Base for every calendar component: a flat list of parsed property lines plus a back
    ''' reference to the owning CCalendar.
    ''' </summary>
    Public Class CCalendarItem
        Public m_CalendarItemFeatures As List(Of CVCalendar.CCalendarItemFeature) = Nothing
        Public m_myCalendar As CVCalendar.CCalendar = Nothing

        ''' <summary>
        ''' Separators used to cut raw text into components; CCalendar and the subclasses split on
        ''' these same strings.
        ''' </summary>
        Public Shared m_sBegin As String = "BEGIN:"
        Public Shared m_sEnd As String = "END:"

        ''' <summary>
        ''' Passing Nothing leaves m_CalendarItemFeatures as Nothing, which CVEvent and CVTimeZone
        ''' rely on before calling AddData themselves.
        ''' </summary>
        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            AddData(sRaw)
            m_myCalendar = myCalendar
        End Sub

        ''' <summary>
        ''' Unfolds continuation lines (a line break followed by a space or tab), turns bare LF into
        ''' CRLF, and splits the text into one entry per property line.
        ''' </summary>
        Public Sub AddData(ByVal sRaw As String)
            If (Not String.IsNullOrEmpty(sRaw)) Then
                ' workaround for big big big fields data
                Dim saItems As String() = sRaw.Replace(ControlChars.NewLine + " ", "").Replace(ControlChars.NewLine + ControlChars.Tab, "").Replace(ControlChars.Lf + " ", "").Replace(vbLf, vbCrLf).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                ' Each call replaces the list rather than appending to it, so only the data from
                ' the last AddData call remains.
                m_CalendarItemFeatures = New List(Of CVCalendar.CCalendarItemFeature)()
                For Each sItem As String In saItems
                    If (Not String.IsNullOrEmpty(sItem)) AndAlso (Not String.IsNullOrWhiteSpace(sItem)) Then
                        ' This trim is needed because turning LF into CRLF changes an existing
                        ' CRLF into CR CR LF. For example "A\r\nB" becomes "A\r\r\nB" and splits
                        ' into "A\r" and "B", leaving a stray CR.
                        sItem = sItem.Trim(New Char() {ControlChars.Cr, ControlChars.Lf})
                        m_CalendarItemFeatures.Add(New CVCalendar.CCalendarItemFeature(sItem))
                    End If
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Created only when a split piece starts with VERSION; the whole piece, up to the next BEGIN:,
    ''' becomes its features.
    ''' </summary>
    Public Class CVersion
        Inherits CVCalendar.CCalendarItem

        Public Shared m_sVersionID As String = "VERSION"

        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            MyBase.New(sRaw, myCalendar)
        End Sub
    End Class

    ''' <summary>
    ''' Receives text starting with VTIMEZONE and splits it again on BEGIN:. Only the piece that
    ''' starts with VTIMEZONE, minus that keyword, reaches AddData, so nested STANDARD and DAYLIGHT
    ''' blocks add no features.
    ''' </summary>
    Public Class CVTimeZone
        Inherits CVCalendar.CCalendarItem

        Public Shared m_sTimeZoneID As String = "VTIMEZONE"

        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            MyBase.New(Nothing, myCalendar)
            Dim saEvents As String() = sRaw.Split(New String() {CVCalendar.CCalendarItem.m_sBegin}, StringSplitOptions.RemoveEmptyEntries)
            For idx As Integer = 0 To saEvents.Count - 1
                Dim sEventData As String = saEvents(idx)
                If sEventData.StartsWith(CVCalendar.CVTimeZone.m_sTimeZoneID, StringComparison.InvariantCultureIgnoreCase) Then
                    AddData(sEventData.Substring(CVCalendar.CVTimeZone.m_sTimeZoneID.Length))
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Built like CVTimeZone: nested blocks such as VALARM are split off and skipped, so only the
    ''' event's own property lines become features.
    ''' </summary>
    Public Class CVEvent
        Inherits CVCalendar.CCalendarItem

        Public Shared m_sEventID As String = "VEVENT"
        ''' <summary>
        ''' Maps property names to row labels. A name missing here is never rendered, and the empty
        ''' DESCRIPTION label produces a full-width row with no caption.
        ''' </summary>
        Private Shared m_eventItemsDict As New Dictionary(Of String, String) From { _
                                                              {"SUMMARY", "Subject"}, _
                                                              {"LOCATION", "Location"}, _
                                                              {"DTSTART", "Start"}, _
                                                              {"DTEND", "End"}, _
                                                              {"ORGANIZER", "Organizer"}, _
                                                              {"CATEGORIES", "Categories"}, _
                                                              {"DESCRIPTION", ""}}

        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            MyBase.New(Nothing, myCalendar)
            Dim saEvents As String() = sRaw.Split(New String() {CVCalendar.CCalendarItem.m_sBegin}, StringSplitOptions.RemoveEmptyEntries)
            For idx As Integer = 0 To saEvents.Count - 1
                Dim sEventData As String = saEvents(idx)
                If sEventData.StartsWith(CVCalendar.CVEvent.m_sEventID, StringComparison.InvariantCultureIgnoreCase) Then
                    AddData(sEventData.Substring(CVCalendar.CVEvent.m_sEventID.Length))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Collects every feature whose name matches without regard to case, since a property may
        ''' repeat. Returns Nothing for an empty name or a component with no features, and an empty
        ''' list when nothing matches.
        ''' </summary>
        Public Function GetItemValues(ByVal sItemName As String) As List(Of CVCalendar.CCalendarItemValue)
            If String.IsNullOrEmpty(sItemName) Or IsNothing(m_CalendarItemFeatures) Then
                Return Nothing
            End If
            Dim ciivs As New List(Of CVCalendar.CCalendarItemValue)
            For Each CalendarEventFeature As CVCalendar.CCalendarItemFeature In m_CalendarItemFeatures
                If (String.Compare(CalendarEventFeature.m_sName, sItemName, True) = 0) Then
                    ciivs.Add(New CVCalendar.CCalendarItemValue(CalendarEventFeature.m_sValue, If(CalendarEventFeature.m_saParams Is Nothing, Nothing, CalendarEventFeature.m_saParams.ToArray())))
                End If
            Next
            Return ciivs
        End Function

        ''' <summary>
        ''' First tries the name as a system time-zone ID. If that throws, it replaces GMT with UTC
        ''' and compares the name against each system zone's display string. Returns Nothing when
        ''' neither attempt matches.
        ''' </summary>
        Private Function GetTimeZoneByID(ByVal strTZ As String) As System.TimeZoneInfo
            Dim oTimeZoneInfo As System.TimeZoneInfo = Nothing
            If String.IsNullOrEmpty(strTZ) Then
                Return oTimeZoneInfo
            End If
            Try
                oTimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById(strTZ)
                Return oTimeZoneInfo
            Catch ex As Exception
            End Try
            strTZ = strTZ.Replace("GMT", "UTC")
            Dim roTimeZones As System.Collections.ObjectModel.ReadOnlyCollection(Of System.TimeZoneInfo) = System.TimeZoneInfo.GetSystemTimeZones()
            For Each oTimeZoneInfo In roTimeZones
                If String.Compare(strTZ, oTimeZoneInfo.ToString, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                    Return oTimeZoneInfo
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Parses the basic form yyyyMMdd[Thhmmss[Z]], converts the result to the machine's local
        ''' time, and prints the weekday, the short date and, when a time part exists, the long
        ''' time.
        ''' </summary>
        Private Function GetFormattedDTString(ByVal sRawData As String, ByVal sTzID As String) As String
            If String.IsNullOrEmpty(sRawData) Then
                Return Nothing
            End If
            sRawData = sRawData.Trim(New Char() {ControlChars.Cr, ControlChars.Lf})
            ' Splitting on 'T' gives the date and, when present, the time; a date-only value
            ' leaves sTime empty.
            Dim saDatas() As String = sRawData.Split(New Char() {"T"c})
            Dim dCurDate As System.DateTime = System.DateTime.ParseExact(saDatas(0), "yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None)
            Dim sTime As String = If(saDatas.Count >= 2, saDatas(1), "")
            Dim bIsUTC As Boolean = sTime.EndsWith("z", StringComparison.InvariantCultureIgnoreCase)
            ' The time digits are read only when at least six characters exist; otherwise midnight
            ' is used. Only the first six characters are taken, so a trailing Z never reaches
            ' Convert.
            Dim saTimeParts As String() = If(sTime.Length >= 6, New String() {sTime.Substring(0, 2), sTime.Substring(2, 2), sTime.Substring(4, 2)}, New String() {"0", "0", "0"})
            Dim dCurDateTime As System.DateTime = Nothing
            ' UTC values are converted to local time. For example 143000Z on a machine at UTC+1
            ' becomes 15:30:00.
            If bIsUTC Then
                dCurDateTime = New System.DateTime(dCurDate.Year, dCurDate.Month, dCurDate.Day, Convert.ToInt32(saTimeParts(0)), Convert.ToInt32(saTimeParts(1)), Convert.ToInt32(saTimeParts(2)), System.DateTimeKind.Utc)
                dCurDateTime = System.TimeZoneInfo.ConvertTime(dCurDateTime, System.TimeZoneInfo.Utc, System.TimeZoneInfo.Local)
            Else
                ' A time with no Z and no TZID is treated as already local.
                If String.IsNullOrEmpty(sTzID) Then
                    dCurDateTime = New System.DateTime(dCurDate.Year, dCurDate.Month, dCurDate.Day, Convert.ToInt32(saTimeParts(0)), Convert.ToInt32(saTimeParts(1)), Convert.ToInt32(saTimeParts(2)), System.DateTimeKind.Local)
                Else
                    ' With a TZID, the wall-clock time is read in that zone and converted to local
                    ' time. If the zone is not found, the value stays unconverted; if anything
                    ' throws, the value last assigned is kept.
                    Try
                        dCurDateTime = New System.DateTime(dCurDate.Year, dCurDate.Month, dCurDate.Day, Convert.ToInt32(saTimeParts(0)), Convert.ToInt32(saTimeParts(1)), Convert.ToInt32(saTimeParts(2)), System.DateTimeKind.Unspecified)
                        Dim oTimeZoneInfo As System.TimeZoneInfo = GetTimeZoneByID(sTzID)
                        If Not IsNothing(oTimeZoneInfo) Then
                            dCurDateTime = System.TimeZoneInfo.ConvertTime(dCurDateTime, oTimeZoneInfo, System.TimeZoneInfo.Local)
                        End If
                    Catch e As Exception
                    End Try
                End If
            End If
            ' sTime.Any is false for date-only values, so all-day entries print without a time.
            Return dCurDateTime.DayOfWeek.ToString + " " + dCurDateTime.ToShortDateString + If(sTime.Any, " " + dCurDateTime.ToLongTimeString, "")
        End Function

        ''' <summary>
        ''' Returns the text after the first parameter that starts with sIDSign (ignoring case),
        ''' passed through TrimAffix with a double quote. Returns Nothing when there are no
        ''' parameters, no prefix or no match.
        ''' </summary>
        Private Function GetParamValue(ByVal sIDSign As String, ByVal saParams As String()) As String
            If IsNothing(saParams) Or String.IsNullOrEmpty(sIDSign) Then
                Return Nothing
            End If
            Dim sParamValue As String = Nothing
            If Not IsNothing(saParams) Then
                For Each sData As String In saParams
                    If Not String.IsNullOrEmpty(sData) AndAlso sData.StartsWith(sIDSign, StringComparison.InvariantCultureIgnoreCase) Then
                        sParamValue = sData.Substring(sIDSign.Length)
                        sParamValue = Logging.StringExtensions.TrimAffix(sParamValue, """", True, StringComparison.OrdinalIgnoreCase)
                        Exit For
                    End If
                Next
            End If
            Return sParamValue
        End Function

        ''' <summary>
        ''' Builds zero or more table rows for one property. Returns Nothing when the property is
        ''' absent, and an empty string when no value gives a row. The dictionary lookup and the
        ''' Select Case compare case-sensitively, so sItemName must be upper case even though
        ''' GetItemValues ignores case.
        ''' </summary>
        Public Function ExportItemToHTMLString(ByVal sItemName As String) As String
            Dim sHTML As String = ""
            Dim ciivs As List(Of CVCalendar.CCalendarItemValue) = GetItemValues(sItemName)
            If IsNothing(ciivs) OrElse ciivs.Count < 1 Then
                Return Nothing
            End If
            For Each item As CVCalendar.CCalendarItemValue In ciivs
                Dim sValue As String = item.m_sValue
                Dim sName As String = Nothing
                If (Not String.IsNullOrEmpty(sValue)) AndAlso (m_eventItemsDict.TryGetValue(sItemName, sName)) Then
                    Select Case sItemName
                        Case "DTSTART", "DTEND"
                            ' Dates are reformatted using their own TZID parameter, when they have
                            ' one.
                            Dim sTZID As String = GetParamValue("TZID=", item.m_saParams)
                            sValue = GetFormattedDTString(sValue, sTZID)
                        Case "ORGANIZER"
                            ' The organizer shows its CN parameter when present; otherwise the raw
                            ' value, such as a mailto URI, is kept.
                            Dim sCN As String = GetParamValue("CN=", item.m_saParams)
                            If Not String.IsNullOrEmpty(sCN) Then
                                sValue = sCN
                            End If
                        Case "DESCRIPTION", "LOCATION"
                            ' Escaped \n becomes a real line feed, and then every remaining
                            ' backslash is removed, which also unescapes \, and \;.
                            sValue = sValue?.Replace("\n", vbLf)
                            sValue = sValue?.Replace("\", "")
                        Case Else
                    End Select
                    ' A non-empty label gets a colon and a two-column row; the empty DESCRIPTION
                    ' label gives a single full-width cell.
                    If sName.Any Then
                        sName += ":"
                    End If
                    If (Not String.IsNullOrEmpty(sValue)) AndAlso (sValue.Any) Then
                        sValue = Logging.StringExtensions.TrimAffix(sValue, ";", True, StringComparison.OrdinalIgnoreCase)
                        ' Encoding happens before "<br>" is inserted, so the tag is not escaped.
                        ' Spaces become &nbsp; so runs of spaces survive the HTML import.
                        sValue = System.Net.WebUtility.HtmlEncode(sValue).Replace(vbLf, "<br>")
                        If sName.Any Then
                            ' For example SUMMARY "Team meeting" yields a row with "Subject:" in
                            ' bold in the 20% cell and "Team&nbsp;meeting" in the 80% cell.
                            sHTML += "<tr><td width=""20%""><b>" + sName.Replace(" ", "&nbsp;") + "</b></td><td width=""80%"">" + sValue.Replace(" ", "&nbsp;") + "</td></tr>"
                        Else
                            sHTML += "<tr><td width=""100%"">" + sValue.Replace(" ", "&nbsp;") + "</td></tr>"
                        End If
                    End If
                End If
            Next
            Return sHTML
        End Function
    End Class

    ''' <summary>
    ''' Unlike CVEvent, this type and the two below pass the raw text straight to the base. The
    ''' leading keyword becomes a feature with no value, and nested BEGIN:/END: lines stay in as
    ''' features.
    ''' </summary>
    Public Class CVToDo
        Inherits CVCalendar.CCalendarItem

        Public Shared m_sToDoID As String = "VTODO"

        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            MyBase.New(sRaw, myCalendar)
        End Sub
    End Class

    Public Class CVJournal
        Inherits CVCalendar.CCalendarItem

        Public Shared m_sJournalID As String = "VJOURNAL"

        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            MyBase.New(sRaw, myCalendar)
        End Sub
    End Class

    Public Class CVFreeBusy
        Inherits CVCalendar.CCalendarItem

        Public Shared m_sFreeBusyID As String = "VFREEBUSY"

        Public Sub New(ByVal sRaw As String, ByVal myCalendar As CVCalendar.CCalendar)
            MyBase.New(sRaw, myCalendar)
        End Sub
    End Class

    ''' <summary>
    ''' Holds one occurrence of a property. The params array is cloned, so later changes to the
    ''' caller's array do not reach it.
    ''' </summary>
    Public Class CCalendarItemValue
        Public m_sValue As String = Nothing
        Public m_saParams As String() = Nothing

        Public Sub New(ByVal sValue As String, ByVal saParams As String())
            m_sValue = sValue
            m_saParams = If(saParams Is Nothing, Nothing, CType(saParams.Clone, String()))
        End Sub
    End Class

    ''' <summary>
    ''' One VCALENDAR block, cut into typed components.
    ''' </summary>
    Public Class CCalendar
        ''' <summary>
        ''' Components in the order their BEGIN: markers appear. Pieces with unknown keywords, such
        ''' as VALARM or STANDARD, are not added.
        ''' </summary>
        Public m_iCallendarItems As List(Of CVCalendar.CCalendarItem)

        ''' <summary>
        ''' Rebuilds the text from piece nStartPos onward, putting back the BEGIN: separator that
        ''' Split removed before each piece.
        ''' </summary>
        Private Function CombineStringArrayItems(ByVal sa As String(), ByVal nStartPos As Integer, ByVal sBegin As String) As String
            If IsNothing(sa) OrElse (Not sa.Any) OrElse (nStartPos < 0) Then
                Return Nothing
            End If
            Dim sOut As String = ""
            For idx As Integer = nStartPos To sa.Count - 1
                sOut += sBegin + sa(idx)
            Next
            Return sOut
        End Function

        ''' <summary>
        ''' Returns the body of the component that starts at piece nPos. It strips the leading
        ''' BEGIN: plus the ID and cuts at the first END: plus the ID, so nested blocks stay inside
        ''' the body. Returns Nothing when that END marker is not found or sits at position 0.
        ''' </summary>
        Private Function GetRawData(ByVal saCalendarItems As String(), ByVal nPos As Integer, ByVal sItemSectionID As String) As String
            If IsNothing(saCalendarItems) OrElse (Not saCalendarItems.Any) Then
                Return Nothing
            End If
            Dim sRawData As String = CombineStringArrayItems(saCalendarItems, nPos, CVCalendar.CCalendarItem.m_sBegin)
            sRawData = sRawData.Substring(CVCalendar.CCalendarItem.m_sBegin.Length + sItemSectionID.Length)
            Dim nEndItemPos As Integer = sRawData.IndexOf(CVCalendar.CCalendarItem.m_sEnd + sItemSectionID)
            If nEndItemPos > 0 Then
                Return sRawData.Substring(0, nEndItemPos)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Each piece from splitting on BEGIN: is trimmed of CR/LF and matched by its leading
        ''' keyword. Each recognised keyword is prefixed back onto its body, because the item
        ''' constructors split on it again. When GetRawData returns Nothing, the concatenation
        ''' yields only the keyword, and the item ends up with no features.
        ''' </summary>
        Public Sub New(ByVal siCalendar As String)
            Me.m_iCallendarItems = New List(Of CVCalendar.CCalendarItem)()
            If (Not String.IsNullOrEmpty(siCalendar)) Then
                Dim sa As String() = siCalendar.Split(New String() {CVCalendar.CCalendarItem.m_sBegin}, StringSplitOptions.RemoveEmptyEntries)
                For idx As Integer = 0 To sa.Count - 1
                    Dim sCalendarPart As String = sa(idx)?.Trim(New Char() {ControlChars.Cr, ControlChars.Lf})
                    If sCalendarPart.StartsWith(CVCalendar.CVersion.m_sVersionID, StringComparison.InvariantCultureIgnoreCase) Then
                        m_iCallendarItems.Add(New CVCalendar.CVersion(sCalendarPart, Me))
                    ElseIf sCalendarPart.StartsWith(CVCalendar.CVTimeZone.m_sTimeZoneID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim sData As String = CVCalendar.CVTimeZone.m_sTimeZoneID + GetRawData(sa, idx, CVCalendar.CVTimeZone.m_sTimeZoneID)
                        m_iCallendarItems.Add(New CVCalendar.CVTimeZone(sData, Me))
                    ElseIf sCalendarPart.StartsWith(CVCalendar.CVEvent.m_sEventID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim sData As String = CVCalendar.CVEvent.m_sEventID + GetRawData(sa, idx, CVCalendar.CVEvent.m_sEventID)
                        m_iCallendarItems.Add(New CVCalendar.CVEvent(sData, Me))
                    ElseIf sCalendarPart.StartsWith(CVCalendar.CVToDo.m_sToDoID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim sData As String = CVCalendar.CVToDo.m_sToDoID + GetRawData(sa, idx, CVCalendar.CVToDo.m_sToDoID)
                        m_iCallendarItems.Add(New CVCalendar.CVToDo(sData, Me))
                    ElseIf sCalendarPart.StartsWith(CVCalendar.CVJournal.m_sJournalID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim sData As String = CVCalendar.CVJournal.m_sJournalID + GetRawData(sa, idx, CVCalendar.CVJournal.m_sJournalID)
                        m_iCallendarItems.Add(New CVCalendar.CVJournal(sData, Me))
                    ElseIf sCalendarPart.StartsWith(CVCalendar.CVFreeBusy.m_sFreeBusyID, StringComparison.InvariantCultureIgnoreCase) Then
                        Dim sData As String = CVCalendar.CVFreeBusy.m_sFreeBusyID + GetRawData(sa, idx, CVCalendar.CVFreeBusy.m_sFreeBusyID)
                        m_iCallendarItems.Add(New CVCalendar.CVFreeBusy(sData, Me))
                    End If
                Next
            End If
        End Sub
    End Class

    Private m_AsposeWordsLicense As Object
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Loads the license from an embedded resource on the first call only; the flag makes later
    ''' ConvertFile calls skip the load.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            m_AsposeWordsLicense = New Aspose.Words.License()
            m_AsposeWordsLicense.SetLicense(CCommon.ReadEmbeddedResource("CaldaZa." + CAsposeWordsHelper.m_sLicenseFileName))
        End If
        m_bInitialized = True
    End Sub

    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' The log path is passed on to logging and to destination path generation.
    ''' </summary>
    Public Sub New(ByVal sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Reads the whole file and cuts it at each BEGIN:VCALENDAR. Each piece is truncated at its
    ''' last END:VCALENDAR and parsed; a piece without that marker is dropped. Returns Nothing for a
    ''' missing file or empty text, and otherwise a list that may be empty.
    ''' </summary>
    Public Function LoadICS(ByVal sFilePath As String) As List(Of CVCalendar.CCalendar)
        If String.IsNullOrEmpty(sFilePath) OrElse Not System.IO.File.Exists(sFilePath) Then
            Return Nothing
        End If
        Dim sData As String = System.IO.File.ReadAllText(sFilePath)
        If String.IsNullOrEmpty(sData) Then
            Return Nothing
        End If
        Dim saCalendarParts As String() = sData.Split(New String() {"BEGIN:VCALENDAR"}, StringSplitOptions.RemoveEmptyEntries)
        Dim sTrimString As String = "END:VCALENDAR"
        Dim Calendars As New List(Of CVCalendar.CCalendar)
        For Each sCalendarPart As String In saCalendarParts
            Dim nEndPos As Integer = sCalendarPart.LastIndexOf(sTrimString)
            If nEndPos > 0 Then
                sCalendarPart = sCalendarPart.Substring(0, nEndPos)
                Calendars.Add(New CVCalendar.CCalendar(sCalendarPart))
            End If
        Next
        Return Calendars
    End Function

    ''' <summary>
    ''' Renders only items whose runtime type is exactly CVEvent. Each event that yields at least
    ''' one row becomes its own table followed by &lt;br&gt;, with rows in saVarNames order. Returns
    ''' Nothing when no event yields rows.
    ''' </summary>
    Private Function ExportCalendarToHTML(ByVal saVarNames As String(), ByVal vCalendar As CVCalendar.CCalendar) As String
        If IsNothing(saVarNames) Or IsNothing(vCalendar) OrElse IsNothing(vCalendar.m_iCallendarItems) Then
            Return Nothing
        End If
        Dim sHTML As String = Nothing
        For Each CalendarItem As CVCalendar.CCalendarItem In vCalendar.m_iCallendarItems
            If CalendarItem.GetType() Is GetType(CVCalendar.CVEvent) Then
                Dim my = DirectCast(CalendarItem, CVCalendar.CVEvent)
                Dim eventDatas As New List(Of String)
                For Each varName As String In saVarNames
                    Dim sName As String = my.ExportItemToHTMLString(varName)
                    If Not String.IsNullOrEmpty(sName) Then eventDatas.Add(sName)
                Next
                If eventDatas.Any Then
                    sHTML += "<table width=100% style='font-family:""Segoe UI""'>"
                    For Each sData As String In eventDatas
                        sHTML += sData
                    Next
                    sHTML += "</table><br>"
                End If
            End If
        Next
        Return sHTML
    End Function

    ''' <summary>
    ''' Lays out an A4 portrait page with each calendar in one single-cell table, and puts a page
    ''' break between calendars.
    ''' </summary>
    Public Function GenerateDOC(ByVal vCalendars As List(Of CVCalendar.CCalendar)) As Aspose.Words.Document
        Dim doc As Aspose.Words.Document = New Aspose.Words.Document
        Dim builder As Aspose.Words.DocumentBuilder = New Aspose.Words.DocumentBuilder(doc)
        With builder.PageSetup
            .Orientation = Aspose.Words.Orientation.Portrait
            .PaperSize = PaperSize.A4
            .LeftMargin = 30.0
            .TopMargin = 50.0
            .RightMargin = 30.0
            .BottomMargin = 30.0
        End With
        ' This setting applies to the rows the builder creates afterwards, so the outer cells have
        ' no borders.
        builder.RowFormat.Borders.LineStyle = Aspose.Words.LineStyle.None
        Dim idx As Integer = 1
        For Each vCalendar As CVCalendar.CCalendar In vCalendars
            builder.StartTable()
            builder.InsertCell()
            ' Header fields and descriptions are rendered in two separate passes over all events.
            ' All header tables therefore come first, followed by all descriptions, instead of
            ' pairing them per event.
            Dim sHTML As String = ExportCalendarToHTML(New String() {"SUMMARY", "LOCATION", "DTSTART", "DTEND", "CATEGORIES", "ORGANIZER"}, vCalendar)
            If Not String.IsNullOrEmpty(sHTML) Then
                builder.InsertHtml(sHTML)
            End If
            sHTML = ExportCalendarToHTML(New String() {"DESCRIPTION"}, vCalendar)
            If Not String.IsNullOrEmpty(sHTML) Then
                builder.InsertHtml("<br>" + sHTML)
            End If
            builder.EndRow()
            builder.EndTable()
            ' idx counts calendars so the last one gets no trailing page break. With 3 calendars,
            ' idx reaches 2 and 3 after the first two (both ≤ 3, so a break is added) and 4 after
            ' the third (no break).
            idx += 1
            If (idx <= vCalendars.Count) Then
                builder.InsertBreak(Aspose.Words.BreakType.PageBreak)
            End If
        Next
        Return doc
    End Function

    ''' <summary>
    ''' Runs the pipeline: license, load, build the document, then save. An unreadable or
    ''' calendar-free file gives FileLoadingFailed. A missing target extension or settings other
    ''' than CPDFSaveSettings give InvalidConversion, and the document is built before that check.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As CaldaZa.ITaskProc.Convert_DataExchange, ByVal ls As CaldaZa.ITaskProc.CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CVCalendar::ConvertFile() entry")
        SetLicense()
        Dim lastError As Utils.RC
        Dim vCalendars As List(Of CVCalendar.CCalendar) = LoadICS(dataExchange.sFile)
        If IsNothing(vCalendars) OrElse (vCalendars.Count < 1) Then
            lastError = Utils.RC.FileLoadingFailed
            Return lastError
        End If
        Dim doc As Aspose.Words.Document = GenerateDOC(vCalendars)
        Dim sTargetExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sTargetExt) Then
            lastError = Utils.RC.InvalidConversion
            Return lastError
        End If
        If dataExchange.SaveSettings.GetType Is GetType(CaldaZa.ITaskProc.CPDFSaveSettings) Then
            Dim pgi As New CPathGeneratorInfo(CInt(dataExchange.SaveSettings.nOverwriteExistingFile), dataExchange.sFile, sTargetExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
            Dim sDstPath As String = Nothing
            Dim pdfSaveOptions As Aspose.Words.Saving.PdfSaveOptions = DirectCast(Aspose.Words.Saving.SaveOptions.CreateSaveOptions(Aspose.Words.SaveFormat.Pdf), Aspose.Words.Saving.PdfSaveOptions)
            ' A PDF/A request gives PDF/A-1b compliance; any other request gives PDF 1.5.
            pdfSaveOptions.Compliance = If(CaldaZa.ITaskProc.PDFType.pdfa = dataExchange.SaveSettings.nPDFType, Aspose.Words.Saving.PdfCompliance.PdfA1b, Aspose.Words.Saving.PdfCompliance.Pdf15)
            pdfSaveOptions.PreserveFormFields = True
            Dim psSettings As CaldaZa.ITaskProc.CPDFSaveSettings = DirectCast(dataExchange.SaveSettings, CaldaZa.ITaskProc.CPDFSaveSettings)
            If Not String.IsNullOrEmpty(psSettings.sDstPassword) Then
                ' A non-empty destination password encrypts the output with it as the user
                ' password and no owner password.
                pdfSaveOptions.EncryptionDetails = New PdfEncryptionDetails(psSettings.sDstPassword, Nothing)
            End If
            pdfSaveOptions.PageSet = Aspose.Words.Saving.PageSet.All
            pdfSaveOptions.UseHighQualityRendering = True
            pdfSaveOptions.UseAntiAliasing = True
            ' When GenerateFilePath fails, an entry is still added with sDstPath as it stands and
            ' no file length.
            If CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sDstPath, CFileTools.m_nMaxPathLen) Then
                doc.Save(sDstPath, pdfSaveOptions)
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sDstPath, CFileTools.GetFileLength(sDstPath), Nothing, dataExchange.mw.Clone, 0, Nothing))
            Else
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sDstPath, Nothing, Nothing, dataExchange.mw.Clone, 0, Nothing))
            End If
        Else
            lastError = Utils.RC.InvalidConversion
            Return lastError
        End If
        Return lastError
    End Function

    ''' <summary>
    ''' Reports ICS as the source type and PDF as the target for ConvertFile; any other procedure ID
    ''' gets UnsupportedFeature.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As CaldaZa.ITaskProc.CHelperInfo, ByVal ls As CaldaZa.ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Ics}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function
End Class
