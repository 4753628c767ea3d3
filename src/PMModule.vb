''' <summary>
''' The model that checkModel reads, the message formats, and the decoding and conversion of the
''' summaries and records that PMClass turns into rows.
''' </summary>
Module PMModule

    'MODEL, SET BY checkModel -------------------------------------------------------
    Public gModelType As Byte
    Public gModelVersMaj As Byte
    Public gModelVersMin As Byte

    'DATA FORMATS -------------------------------------------------------------------
    Public summary_data_format As New CLASS_data_format
    Public rec_data_format As New CLASS_data_format

    Public Enum Rate
        FLOW
        APP
    End Enum

    Sub New()

        ' Chr and Asc map bytes above 127 through code page 1252, which .NET has only once this
        ' provider is registered. checkModel calls delay before its first read, so this runs first.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)

    End Sub

    Public Sub delay(ByVal ms As Integer)

        Threading.Thread.Sleep(ms)

    End Sub

    ' Drops the CR LF and any other control characters, in place.
    Public Sub cleanString(ByRef info As String)

        info = New String(info.Where(Function(c) Not Char.IsControl(c)).ToArray)

    End Sub

    Public Sub initDataFormats()

        summary_data_format.indicator = "S"
        summary_data_format.max_length_from_indicator = 60

        rec_data_format.indicator = "R"
        rec_data_format.max_length_from_indicator = 80

    End Sub

    ' Drops ETX, CR and LF and splits what follows the indicator into its fields; no fields when
    ' the indicator is missing.
    Private Function splitFields(ByVal info As String, ByVal indicator As String) As String()

        info = info.Replace(Chr(3), "").Replace(vbCr, "").Replace(vbLf, "")
        If info.StartsWith(indicator) = False Then Return New String() {}

        Return info.Substring(indicator.Length).Split(","c)

    End Function

    ' SUMMARY LINE, THE REPLY TO "S", ACK AND NAK, AT MOST 60 BYTES FROM THE INDICATOR:
    '   S<session>,<farm_id>,<paddock_id>,<record_count>,<avg_height>,<constant>,<multiplier>,<download_count>[ETX] CR LF
    ' avg_height may have a decimal point, the others are whole numbers. ETX (3) comes on the
    ' meter's last summary only.
    Public Function decipherSummary(ByVal info As String) As CLASS_summary

        Dim summary As New CLASS_summary
        Dim fields() As String = splitFields(info, summary_data_format.indicator)

        summary.etx_found = info.Contains(Chr(3))
        summary.invalid_reason = "Bad summary string"

        If fields.Length <> 8 Then Return summary

        If Not (Long.TryParse(fields(0), summary.session) And Long.TryParse(fields(1), summary.farm_id) And
                Long.TryParse(fields(2), summary.paddock_id) And Long.TryParse(fields(3), summary.record_count) And
                Single.TryParse(fields(4), NumberStyles.Float, CultureInfo.InvariantCulture, summary.avg_height) And
                Long.TryParse(fields(5), summary.constant) And Long.TryParse(fields(6), summary.multiplier) And
                Long.TryParse(fields(7), summary.download_count)) Then Return summary

        If summary.session < 0 Or summary.session > 65535 Then
            summary.invalid_reason = "Internal ID outside valid range"
        ElseIf summary.record_count < 0 Or summary.record_count > 65535 Then
            summary.invalid_reason = "# readings outside valid range"
        ElseIf summary.constant < 0 Or summary.constant > 9999 Then
            summary.invalid_reason = "Constant outside valid range"
        ElseIf summary.multiplier < 0 Or summary.multiplier > 999 Then
            summary.invalid_reason = "Multiplier outside valid range"
        Else
            summary.invalid_reason = ""
            summary.is_valid = True
        End If

        Return summary

    End Function

    ' TEXT RECORD, THE REPLY TO "U" AND ACK ON TIER 2 UNITS, AT MOST 80 BYTES FROM THE INDICATOR:
    '   R<session>,<fix>,<sats>,<height>,<ziptd>,<latitude>,<longitude>,<heading>,<speed>,<type>,<rate>[ETX] CR LF
    ' fix is one character (A = fixed, V = none), height in clicks (-1 = no reading), ziptd the
    ' packed date and time, latitude and longitude ddmm.mmmm and dddmm.mmmm (negative south and
    ' west), heading whole degrees, speed tenths of a knot, type and rate as convertType and
    ' convertRate read them. ETX (3) comes on the meter's last record only.
    Public Function decipherRecord(ByVal info As String) As CLASS_record

        Dim rec As New CLASS_record
        Dim fields() As String = splitFields(info, rec_data_format.indicator)

        rec.etx_found = info.Contains(Chr(3))

        If fields.Length <> 11 OrElse fields(1).Length <> 1 Then Return rec

        rec.fix = Asc(fields(1))
        rec.is_valid = Long.TryParse(fields(0), rec.session) And Integer.TryParse(fields(2), rec.sats) And
                Integer.TryParse(fields(3), rec.height) And Long.TryParse(fields(4), rec.ziptd) And
                Double.TryParse(fields(5), NumberStyles.Float, CultureInfo.InvariantCulture, rec.latitude) And
                Double.TryParse(fields(6), NumberStyles.Float, CultureInfo.InvariantCulture, rec.longitude) And
                Integer.TryParse(fields(7), rec.heading) And Integer.TryParse(fields(8), rec.speed) And
                Integer.TryParse(fields(9), rec.type) And Integer.TryParse(fields(10), rec.rate)

        Return rec

    End Function

    ' BULK RECORD, THE REPLY TO 14 (THEN 20 MORE AFTER EACH ACK), BINARY, BIG-ENDIAN:
    '   0 session, 1 fix (character code), 2 sats, 3 height (signed, 255 = -1), 4-7 ziptd,
    '   8-11 latitude x 10000 (signed), 12-15 longitude x 10000 (signed), 16 heading / 2, 17 speed,
    '   model type 0: 18-19 CR LF, 20 bytes; model type 1: 18 type, 19-20 rate, 21 bytes.
    ' getRxString hands each byte on as Chr of it, so Asc gives it back. Returns the text record
    ' form above, without ETX, or "ERROR".
    Public Function convert_short_rec(ByVal info As String) As String

        Dim b(info.Length - 1) As Integer
        Dim rec_type As Integer = 0
        Dim rec_rate As Integer = 0

        For i As Integer = 0 To info.Length - 1
            b(i) = Asc(info(i))
        Next

        If gModelType = 0 Then
            If b.Length <> 20 OrElse b(18) <> 13 OrElse b(19) <> 10 Then Return "ERROR"
        Else
            If b.Length <> 21 Then Return "ERROR"
            rec_type = b(18)
            rec_rate = b(19) << 8 Or b(20)
        End If

        Dim ziptd As Long = CLng(b(4) << 24 Or b(5) << 16 Or b(6) << 8 Or b(7)) And &HFFFFFFFFL
        Dim latitude As Decimal = (b(8) << 24 Or b(9) << 16 Or b(10) << 8 Or b(11)) / 10000D
        Dim longitude As Decimal = (b(12) << 24 Or b(13) << 16 Or b(14) << 8 Or b(15)) / 10000D

        Return rec_data_format.indicator & b(0) & "," & Chr(b(1)) & "," & b(2) & "," & If(b(3) > 127, b(3) - 256, b(3)) & "," &
                ziptd & "," & latitude.ToString("0.0000", CultureInfo.InvariantCulture) & "," &
                longitude.ToString("0.0000", CultureInfo.InvariantCulture) & "," & b(16) * 2 & "," & b(17) & "," &
                rec_type & "," & rec_rate & vbCrLf

    End Function

    ' ziptd packs the date and time into an unsigned 32-bit number, from the top bit down:
    ' year - 2000 (6 bits), month (4), day (5), hour (5), minute (6), second (6).
    ' part 0 gives the date as "DDMMYY", part 1 the time as "HHMMSS".
    Public Function ziptdToString(ByVal ziptd As Long, ByVal part As Integer) As String

        If part = 0 Then
            Return Format(ziptd >> 17 And 31, "00") & Format(ziptd >> 22 And 15, "00") & Format(ziptd >> 26 And 63, "00")
        End If

        Return Format(ziptd >> 12 And 31, "00") & Format(ziptd >> 6 And 63, "00") & Format(ziptd And 63, "00")

    End Function

    ' Degrees and minutes (ddmm.mmmm, negative south or west) to decimal degrees, six decimals.
    Public Function degMinToDeg(ByVal degMin As Double) As String

        Dim deg As Double = Fix(Math.Abs(degMin) / 100)
        deg = deg + (Math.Abs(degMin) - deg * 100) / 60

        Return (Math.Sign(degMin) * deg).ToString("0.000000", CultureInfo.InvariantCulture)

    End Function

    ' Tenths of a knot to km/h, one decimal.
    Public Function convertSpeed(ByVal speed As Integer) As String

        Return (speed * 1.852 / 10).ToString("0.0", CultureInfo.InvariantCulture)

    End Function

    Public Function convertType(ByVal type As Integer) As String

        Select Case type
            Case 0 : Return "NONE"
            Case 1 : Return "LIQUID"
            Case 2 : Return "GRANULAR"
            Case Else : Return "UNKNOWN"
        End Select

    End Function

    ' The flow rate is the high byte and the application rate the low byte, each in tenths.
    Public Function convertRate(ByVal rates As Integer, ByVal which As Rate) As String

        If which = Rate.FLOW Then rates = rates >> 8

        Return ((rates And 255) / 10).ToString("0.0", CultureInfo.InvariantCulture)

    End Function

End Module

Public Class CLASS_data_format
    Public indicator As String
    Public max_length_from_indicator As Byte
End Class

Public Class CLASS_summary
    Public session As Long
    Public farm_id As Long
    Public paddock_id As Long
    Public record_count As Long
    Public avg_height As Single
    Public constant As Long
    Public multiplier As Long
    Public download_count As Long
    Public is_valid As Boolean
    Public invalid_reason As String = ""
    Public etx_found As Boolean
End Class

Public Class CLASS_record
    Public session As Long
    Public fix As Integer 'character code
    Public sats As Integer
    Public height As Integer
    Public ziptd As Long
    Public latitude As Double
    Public longitude As Double
    Public heading As Integer
    Public speed As Integer
    Public type As Integer
    Public rate As Integer
    Public is_valid As Boolean
    Public etx_found As Boolean
End Class
