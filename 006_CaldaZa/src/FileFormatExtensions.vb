Imports System.IO
Imports System.Text

''' <summary>
''' Facts read from files of given formats. HP-GL/2 plot files (.plt): the size of the plot, which
''' CGhostPCLHelper hands to GhostPCL as PJL PAPERWIDTH and PAPERLENGTH.
''' </summary>
Public Module FileFormatExtensions

    ''' <summary>
    ''' HP-GL plotter units: 1016 make one inch. A decipoint is 1/720 inch.
    ''' </summary>
    Private Const PLU_PER_INCH As Double = 1016.0
    Private Const DECIPOINTS_PER_INCH As Double = 720.0

    ''' <summary>
    ''' The plot size instruction (PS length,width) gives the size when the file has one; otherwise
    ''' the largest X and Y the pen is moved to by PA, PR, PU and PD. Length runs along X and width
    ''' along Y, both in decipoints. False with sError set when the file can't be read or moves the
    ''' pen nowhere.
    ''' </summary>
    Public Function TryGetPLTFileDimensionInDecipoints(ByVal sFile As String, ByRef nWidth As Integer, ByRef nLength As Integer, ByRef sError As String) As Boolean
        nWidth = 0
        nLength = 0
        Dim sText As String
        Try
            sText = File.ReadAllText(sFile, Encoding.GetEncoding(28591))
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try

        Dim bRelative As Boolean = False
        Dim x, y, maxX, maxY As Double
        Dim i As Integer = 0
        While i < sText.Length - 1
            Dim c As Char = Char.ToUpperInvariant(sText(i))
            If c < "A"c OrElse c > "Z"c Then
                i += 1
                Continue While
            End If
            Dim sCmd As String = sText.Substring(i, 2).ToUpperInvariant()
            i += 2
            ' A label runs to the ETX character and holds no instructions.
            If sCmd = "LB" Then
                Dim nEnd As Integer = sText.IndexOf(ChrW(3), i)
                i = If(nEnd < 0, sText.Length, nEnd + 1)
                Continue While
            End If
            Dim nStart As Integer = i
            While i < sText.Length AndAlso (Char.IsDigit(sText(i)) OrElse ",.+- ".IndexOf(sText(i)) >= 0)
                i += 1
            End While
            Dim values As New List(Of Double)
            For Each sValue As String In sText.Substring(nStart, i - nStart).Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim d As Double
                If Double.TryParse(sValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then values.Add(d)
            Next
            Select Case sCmd
                Case "PS"
                    If values.Count >= 1 Then
                        nLength = ToDecipoints(values(0))
                        nWidth = ToDecipoints(If(values.Count >= 2, values(1), values(0)))
                        sError = Nothing
                        Return nLength > 0 AndAlso nWidth > 0
                    End If
                Case "IN"
                    bRelative = False
                    x = 0
                    y = 0
                Case "PA", "PR", "PU", "PD"
                    If sCmd = "PA" Then bRelative = False
                    If sCmd = "PR" Then bRelative = True
                    For n As Integer = 0 To values.Count - 2 Step 2
                        x = If(bRelative, x + values(n), values(n))
                        y = If(bRelative, y + values(n + 1), values(n + 1))
                        maxX = Math.Max(maxX, x)
                        maxY = Math.Max(maxY, y)
                    Next
            End Select
        End While

        nLength = ToDecipoints(maxX)
        nWidth = ToDecipoints(maxY)
        If nLength <= 0 OrElse nWidth <= 0 Then
            sError = "No plot size found in '" & sFile & "'"
            Return False
        End If
        sError = Nothing
        Return True
    End Function

    Private Function ToDecipoints(ByVal plu As Double) As Integer
        Return CInt(Math.Round(plu * DECIPOINTS_PER_INCH / PLU_PER_INCH))
    End Function

End Module
