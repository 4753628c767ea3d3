' Downloads summary and record data from a data logger over a serial port and returns each result
' as one pipe-delimited string of CSV-style lines. Each public download opens the port and
' identifies the model through checkModel, which also sets gModelType and the version globals. It
' then sends a request byte and loops: getRxString reads one message, the message is decoded and
' formatted, and a single control byte is sent back (6 to continue, 3 to end). Every path ends at
' disconMe, which closes the port and joins the collected lines. The dlMult field is shared state:
' record loops set it so getRxString does not stop a read at a line feed.
Imports System
Imports System.IO.Ports
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute exposes the public download functions to COM clients. Each returns plain
''' strings, so callers split the result on "|" and then on ",".
''' </summary>
<ComClass()>
Public Class PMClass

    'OBJECTS ------------------------------------------------------------------
    Private WithEvents SP_SIP As New SerialPort

    'MODULE VARIABLES -------------------------------------------------------------
    Private dlMult As Boolean = False

    ''' <summary>
    ''' Returns the model line (or an error), a header, then one CSV line per session summary, each
    ''' followed by "|". Example: "MODEL: MAJOR = 02 MINOR = 15|SESSION,...|3,...|". The loop ends
    ''' on an ETX message, a read error, a summary whose etx_found is set, or a repeat of the first
    ''' session seen.
    ''' </summary>
    Public Function getSummary(ByVal portNumber As Byte) As String

        ' Holds the first valid session number. Seeing it again means the unit has cycled back to
        ' the start of its list.
        Dim session As Integer = 0
        Dim i As Integer
        Dim return_string As String
        Dim capString As String
        ' Counts corrective retries. It is only reset after reaching 3, so attempts accumulate
        ' across the whole download rather than per summary.
        Dim session_repeat_count As Integer = 0
        Dim capList As New List(Of String)

        capString = checkModel(portNumber)
        capList.Add(capString)

        ' checkModel prefixes every failure with "ERROR", so this catches port, send, response and
        ' version failures alike.
        If capString.Contains("ERROR") Then GoTo disconMe

        capList.Add("SESSION,FARM_ID,PADD_ID,REC_COUNT,AVG_HT,CONST,MULT,DL_COUNT")

        ' Must run before getRxString below, which uses summary_data_format for its read length.
        initDataFormats()

        ' Drops any leftover bytes from the identification exchange so the first read starts on a
        ' summary message.
        clearRxBuffer()

        Dim sentOK As Boolean = sendByte(Asc("S")) 'SEND REQUEST TO DL SUMMARY DATA
        If sentOK = False Then GoTo disconMe

        delay(100)

Lab_GetNextString:

        ' getRxString returns exactly "ERROR" on timeout or "ETX" on a bare 3,13,10 message.
        ' Otherwise it returns the raw characters.
        capString = getRxString(summary_data_format.max_length_from_indicator)

        If capString = "ERROR" Then
            capList.Add("ERROR - COULDN'T RETRIEVE SUMMARY DATA")
            GoTo disconMe

        ElseIf capString = "ETX" Then
            sendByte(3)
            GoTo disconMe
        End If

        ' The validity flag and the reason text are checked separately below. An invalid summary
        ' with an empty reason still falls through to the session checks.
        Dim summary As CLASS_summary = decipherSummary(capString)

        If summary.is_valid = False Then
            capList.Add("ERROR - INVALID SUMMARY STRING")
        Else
            capString = summary.session.ToString & ","
            capString = capString & summary.farm_id.ToString & ","
            capString = capString & summary.paddock_id.ToString & ","
            capString = capString & summary.record_count.ToString & ","
            capString = capString & summary.avg_height.ToString & ","
            capString = capString & summary.constant.ToString & ","
            capString = capString & summary.multiplier.ToString & ","
            capString = capString & summary.download_count.ToString
            capList.Add(capString)
        End If

        If summary.invalid_reason <> "" Then

            ' These four reason texts must match decipherSummary's wording exactly. Range failures
            ' are accepted with byte 6 so the unit moves on instead of resending the same bad
            ' data.
            If summary.invalid_reason = "Internal ID outside valid range" Or summary.invalid_reason = "# readings outside valid range" Or
                    summary.invalid_reason = "Constant outside valid range" Or summary.invalid_reason = "Multiplier outside valid range" Then

                sendByte(6)

            Else
                session_repeat_count = session_repeat_count + 1

                'try 3 times to correct this error before assuming end of list
                If session_repeat_count < 3 Then
                    ' Byte 21 is sent in place of the byte-6 acknowledgement, for reasons other
                    ' than the four above. On the third attempt a 6 is sent instead, so the
                    ' exchange cannot stall on one message.
                    sendByte(21)
                Else
                    session_repeat_count = 0
                    sendByte(6)
                End If
            End If

            ' A summary with a reason is never used for session tracking; the loop goes straight
            ' to the next read.
            GoTo Lab_GetNextString
        End If

        If session = 0 Then
            session = summary.session
            GoTo Lab_SendACK
        End If

        If summary.session = session Then 'TO PREVENT PINGPONG EFFECT
            sendByte(3)
            GoTo disconMe
        End If

Lab_SendACK:
        ' A summary that carries its own termination flag ends the exchange with byte 3 rather
        ' than requesting another.
        If summary.etx_found = True Then
            sendByte(3)
            GoTo disconMe
        Else
            sendByte(6)
            GoTo Lab_GetNextString
        End If

disconMe:

        disconnectComms()

        return_string = ""

        ' Each entry, including the last, is followed by "|", so a client splitting the result
        ' sees a trailing empty field.
        For i = 1 To capList.Count
            return_string = return_string & capList(i - 1)
            return_string = return_string & "|"
        Next

        Return return_string

    End Function

    ''' <summary>
    ''' Record download using the "U" request. Unlike getRecords, it acknowledges every record with
    ''' byte 6. A numRecs of -1 means up to 65536 records; any other value caps the count, so 1
    ''' stops after the first record.
    ''' </summary>
    Public Function getRecordsTier2(ByVal portNumber As Byte, ByVal numRecs As Integer) As String

        Dim session As Integer = 0
        Dim i As Integer
        Dim return_string As String
        Dim capString As String
        Dim rec As CLASS_record
        Dim recIdx As Integer = 0
        Dim recCount As Integer = 0

        Dim capList As New List(Of String)

        capString = checkModel(portNumber)
        capList.Add(capString)

        If capString.Contains("ERROR") Then GoTo disconMe

        capList.Add("SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,PQUAL")

        initDataFormats()

        clearRxBuffer()

        If numRecs = -1 Then numRecs = 65536

        Dim sentOK As Boolean = sendByte(Asc("U")) 'SEND REQUEST TO DL RECORD DATA
        If sentOK = False Then GoTo disconMe

        delay(100)

Lab_GetNextString:

        ' Reads up to rec_data_format.max_length_from_indicator characters. This is why
        ' initDataFormats must have run first.
        capString = getRxString(rec_data_format.max_length_from_indicator)

        If capString = "ERROR" Then
            capList.Add("ERROR - COULDN'T RETRIEVE RECORD DATA")
            GoTo disconMe

        ElseIf capString = "ETX" Then
            sendByte(3)
            GoTo disconMe
        End If

        ' The record is counted before decoding, so invalid records still count toward numRecs.
        recCount = recCount + 1

        rec = decipherRecord(capString)

        If rec.is_valid = False Then
            capList.Add("ERROR - INVALID RECORD STRING")
            ' Clearing etx_found stops an unreadable record from ending the loop. Only the count
            ' or a later ETX can end it then.
            rec.etx_found = False

        Else
            capString = rec.session.ToString & ","
            capString = capString & Chr(rec.fix) & ","
            capString = capString & rec.sats.ToString & ","
            capString = capString & rec.height.ToString & ","
            capString = capString & ziptdToString(rec.ziptd, 0) & ","
            capString = capString & ziptdToString(rec.ziptd, 1) & ","
            capString = capString & degMinToDeg(rec.latitude) & ","
            capString = capString & degMinToDeg(rec.longitude) & ","
            capString = capString & rec.heading.ToString & ","
            capString = capString & convertSpeed(rec.speed) & ","
            ' Fills the PQUAL column with a constant so the line matches the header's eleven
            ' fields.
            capString = capString & "0" 'V2 FEATURE
            capList.Add(capString)
        End If

        'TIER 2 UNIT PROTOCOL IS DIFFERENT THAN TIER 1 - MULTIPLE RECORDS SENT WITH ONE REQUEST
        'AS LONG AS WE KNOW THE ETX (TERMINATION) CHAR WILL BE ACCOUNTED FOR, WE SHOULDN'T HAVE TO SEND 06 ACKS
        'THUS, COUNT AND REQUEST MORE MESSAGES. WHENEVER WE DO NOT KNOW THE ETX, COMMUNICATIONS ARE OUT OF SYNC AND
        'WE MUST END ALL COMMUNICATIONS IMMEDIATELY

        If rec.etx_found = True Or recCount >= numRecs Then
            sendByte(3)
            GoTo disconMe
        Else
            sendByte(6)
            GoTo Lab_GetNextString
        End If

disconMe:

        disconnectComms()

        return_string = ""

        For i = 1 To capList.Count
            return_string = return_string & capList(i - 1)
            return_string = return_string & "|"
        Next

        Return return_string

    End Function

    ''' <summary>
    ''' Downloads records until one is stamped at or before the given end time, or until ETX, or
    ''' until 65536 records. If any end field is out of range, every field falls back to the same
    ''' default as an all-zero record stamp. Since zero-stamp records are skipped, the download then
    ''' runs until ETX or the record cap.
    ''' </summary>
    Public Function getRecords(ByVal portNumber As Byte, endYear As Integer, endMonth As Byte,
                                                         endDay As Byte, endHour As Byte,
                                                         endMinute As Byte, endSecond As Byte) As String

        Dim session As Integer = 0
        Dim i As Integer
        Dim return_string As String
        Dim capString As String
        Dim rec As CLASS_record
        Dim recIdx As Integer = 0
        Dim recCount As Integer = 0
        Dim ack_count As Integer = 0
        ' Number of records between acknowledgements. The unit streams several records per
        ' request, so byte 6 is sent only every max_interval records.
        Dim max_interval As Integer = 20
        Dim dateFinished As Boolean = False

        Dim capList As New List(Of String)

        capString = checkModel(portNumber)
        capList.Add(capString)

        If capString.Contains("ERROR") Then GoTo disconMe

        ' gModelType was just set by checkModel: 0 gives the eleven-column layout, any other value
        ' the thirteen-column layout with type and rates.
        If gModelType = 0 Then
            capList.Add("SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,PQUAL")
        Else
            capList.Add("SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,TYPE,FLOW-RATE,APP-RATE")
        End If

        initDataFormats()

        clearRxBuffer()

        If endYear < 2000 Or endYear > 2200 Or endMonth < 1 Or endMonth > 12 Or
                endDay < 1 Or endDay > 31 Or endHour < 0 Or endHour > 23 Or
                endMinute < 0 Or endMinute > 59 Or endSecond < 0 Or endSecond > 59 Then

            'DEFAULT, RETRIEVE START AT BEGINNING OF #D013
            endYear = 2000
            endMonth = 1
            endDay = 1
            endHour = 0
            endMinute = 0
            endSecond = 0

        End If

        Dim sentOK As Boolean = sendByte(14)
        If sentOK = False Then GoTo disconMe

        delay(100)

        ' Starting one below the interval means the first record pushes ack_count to 20, so an
        ' acknowledgement goes out at once. After that one goes out every 20th record.
        ack_count = max_interval - 1

Lab_GetNextString:

        ' Read lengths are fixed at 20 or 21 characters per model type. With dlMult set,
        ' getRxString ignores a line feed and reads until that length is reached.
        dlMult = True
        If gModelType = 0 Then
            capString = getRxString(20)
        Else
            capString = getRxString(21)
        End If
        dlMult = False

        If capString = "ERROR" Then
            capList.Add("ERROR - COULDN'T RETRIEVE RECORD DATA")
            GoTo disconMe

        ElseIf capString = "ETX" Then
            sendByte(3)
            GoTo disconMe
        End If

        'CONVERT TO NEW FORMAT -> ALLOWS US TO PROCESS SHORT/LONG SAME WAY
        capString = convert_short_rec(capString)
        If capString = "ERROR" Then GoTo disconMe

        rec = decipherRecord(capString)

        If rec.is_valid = False Then
            ' An invalid record ends the download at once, so the branch below only ever sees
            ' valid records.
            GoTo disconMe
        End If

        recCount = recCount + 1
        ack_count = ack_count + 1

        If rec.is_valid = False Then
            capList.Add("ERROR - INVALID RECORD STRING")
            rec.etx_found = False

        Else
            capString = rec.session.ToString & ","
            capString = capString & Chr(rec.fix) & ","
            capString = capString & rec.sats.ToString & ","
            capString = capString & rec.height.ToString & ","
            capString = capString & ziptdToString(rec.ziptd, 0) & ","
            capString = capString & ziptdToString(rec.ziptd, 1) & ","
            capString = capString & degMinToDeg(rec.latitude) & ","
            capString = capString & degMinToDeg(rec.longitude) & ","
            capString = capString & rec.heading.ToString & ","
            capString = capString & convertSpeed(rec.speed) & ","

            If gModelType = 0 Then
                capString = capString & "0"
            Else
                capString = capString & convertType(rec.type) & ","
                capString = capString & convertRate(rec.rate, Rate.FLOW) & ","
                capString = capString & convertRate(rec.rate, Rate.APP)
            End If

            ' Records with a negative height are still counted and date-checked but are not added
            ' to the output.
            If rec.height > -1 Then capList.Add(capString)

            'CHECK DATES
            Dim startDate As String
            ' ziptdToString(…, 0) is read as DDMMYY: day from characters 1-2, month from 3-4,
            ' two-digit year from 5-6 plus 2000. Index 1 is read as HHMMSS.
            startDate = ziptdToString(rec.ziptd, 0)

            Dim startYr As Integer = CInt(Right(startDate, 2)) + 2000
            Dim startMth As Byte = CByte(Mid(startDate, 3, 2))
            Dim startDy As Byte = CByte(Left(startDate, 2))

            startDate = ziptdToString(rec.ziptd, 1)

            Dim startHr As Byte = CByte(Left(startDate, 2))
            Dim startMins As Byte = CByte(Mid(startDate, 3, 2))
            Dim startSecs As Byte = CInt(Right(startDate, 2))


            ' An all-zero stamp is never compared, so it cannot end the download even when the end
            ' time is the default.
            If startYr = 2000 And startMth = 1 And startDy = 1 And startHr = 0 And startMins = 0 And startSecs = 0 Then GoTo tagSkip

            'A. IF FOUND YEAR EQUALS OR SURPASSES YEAR - NEXT CHECK
            If startYr < endYear Then GoTo tagDlFinished

            'B. IF FOUND MONTH EQUALS OR SURPASSES MONTH -NEXT CHECK
            If startYr <= endYear AndAlso startMth < endMonth Then GoTo tagDlFinished

            'C. IF FOUND DAY EQUALS OR SURPASSES DAY - NEXT CHECK
            If startYr <= endYear AndAlso startMth <= endMonth AndAlso startDy < endDay Then GoTo tagDlFinished

            'D. IF FOUND HOUR EQUALS OR SURPASSES HOUR - NEXT CHECK
            If startYr <= endYear AndAlso startMth <= endMonth AndAlso startDy <= endDay AndAlso startHr < endHour Then GoTo tagDlFinished

            'E. IF FOUND MINUTE EQUALS OR SURPASSES MINUTE - NEXT CHECK
            If startYr <= endYear AndAlso startMth <= endMonth AndAlso startDy <= endDay AndAlso startHr <= endHour AndAlso startMins < endMinute Then GoTo tagDlFinished

            'F. IF FOUND SECOND EQUALS OR SURPASSES SECOND - DONE COMPARE
            If startYr <= endYear AndAlso startMth <= endMonth AndAlso startDy <= endDay AndAlso startHr <= endHour AndAlso startMins <= endMinute AndAlso startSecs <= endSecond Then GoTo tagDlFinished

            GoTo tagSkip

tagDlFinished:

            ' The record that meets the end time has already been added above, so it is included
            ' in the output.
            dateFinished = True

        End If

tagSkip:

        'TIER 2 UNIT PROTOCOL IS DIFFERENT THAN TIER 1 - MULTIPLE RECORDS SENT WITH ONE REQUEST
        'AS LONG AS WE KNOW THE ETX (TERMINATION) CHAR WILL BE ACCOUNTED FOR, WE SHOULDN'T HAVE TO SEND 06 ACKS
        'THUS, COUNT AND REQUEST MORE MESSAGES. WHENEVER WE DO NOT KNOW THE ETX, COMMUNICATIONS ARE OUT OF SYNC AND
        'WE MUST END ALL COMMUNICATIONS IMMEDIATELY

        If rec.etx_found = True Or recCount >= 65536 Or dateFinished = True Then
            ' After byte 3 the unit may still be streaming. The pause and buffer clear discard
            ' those bytes before the port closes.
            sendByte(3)
            delay(100)
            clearRxBuffer()
            GoTo disconMe
        End If

        If ack_count >= max_interval Then
            ' Reassigns the same interval on every acknowledgement, so the spacing stays at 20
            ' records.
            max_interval = 20
            sendByte(6)
            ack_count = 0
        End If

        GoTo Lab_GetNextString

disconMe:

        disconnectComms()

        return_string = ""

        For i = 1 To capList.Count
            return_string = return_string & capList(i - 1)
            return_string = return_string & "|"
        Next

        Return return_string

    End Function

    ''' <summary>
    ''' Same download loop as the date-bounded getRecords, but it stops only on ETX, an error, an
    ''' invalid record or numRecs records. A numRecs of -1 means up to 65536.
    ''' </summary>
    Public Function getRecords(portNumber As Byte, numRecs As Integer) As String

        Dim session As Integer = 0
        Dim i As Integer
        Dim capString As String
        Dim return_string As String
        Dim rec As CLASS_record
        Dim recIdx As Integer = 0
        Dim recCount As Integer = 0
        Dim ack_count As Integer = 0
        Dim max_interval As Integer = 20

        Dim capList As New List(Of String)

        capString = checkModel(portNumber)
        capList.Add(capString)

        If capString.Contains("ERROR") Then GoTo disconMe

        If gModelType = 0 Then
            capList.Add("SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,PQUAL")
        Else
            capList.Add("SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,TYPE,FLOW-RATE,APP-RATE")
        End If

        initDataFormats()

        clearRxBuffer()

        If numRecs = -1 Then numRecs = 65536

        Dim sentOK As Boolean = sendByte(14)
        If sentOK = False Then GoTo disconMe

        delay(100)

        ' The first record triggers an immediate acknowledgement, as in the other overload.
        ack_count = max_interval - 1

Lab_GetNextString:

        dlMult = True
        If gModelType = 0 Then
            capString = getRxString(20)
        Else
            capString = getRxString(21)
        End If
        dlMult = False

        If capString = "ERROR" Then
            capList.Add("ERROR - COULDN'T RETRIEVE RECORD DATA")
            GoTo disconMe

        ElseIf capString = "ETX" Then
            sendByte(3)
            GoTo disconMe
        End If

        'CONVERT TO NEW FORMAT -> ALLOWS US TO PROCESS SHORT/LONG SAME WAY
        capString = convert_short_rec(capString)
        If capString = "ERROR" Then GoTo disconMe

        rec = decipherRecord(capString)

        If rec.is_valid = False Then
            GoTo disconMe
        End If

        recCount = recCount + 1
        ack_count = ack_count + 1

        If rec.is_valid = False Then
            capList.Add("ERROR - INVALID RECORD STRING")
            rec.etx_found = False

        Else
            capString = rec.session.ToString & ","
            capString = capString & Chr(rec.fix) & ","
            capString = capString & rec.sats.ToString & ","
            capString = capString & rec.height.ToString & ","
            capString = capString & ziptdToString(rec.ziptd, 0) & ","
            capString = capString & ziptdToString(rec.ziptd, 1) & ","
            capString = capString & degMinToDeg(rec.latitude) & ","
            capString = capString & degMinToDeg(rec.longitude) & ","
            capString = capString & rec.heading.ToString & ","
            capString = capString & convertSpeed(rec.speed) & ","

            If gModelType = 0 Then
                capString = capString & "0"
            Else
                capString = capString & convertType(rec.type) & ","
                capString = capString & convertRate(rec.rate, Rate.FLOW) & ","
                capString = capString & convertRate(rec.rate, Rate.APP)
            End If

            ' Filtered records still count toward numRecs, so fewer than numRecs lines may be
            ' returned.
            If rec.height > -1 Then capList.Add(capString)
        End If

        'TIER 2 UNIT PROTOCOL IS DIFFERENT THAN TIER 1 - MULTIPLE RECORDS SENT WITH ONE REQUEST
        'AS LONG AS WE KNOW THE ETX (TERMINATION) CHAR WILL BE ACCOUNTED FOR, WE SHOULDN'T HAVE TO SEND 06 ACKS
        'THUS, COUNT AND REQUEST MORE MESSAGES. WHENEVER WE DO NOT KNOW THE ETX, COMMUNICATIONS ARE OUT OF SYNC AND
        'WE MUST END ALL COMMUNICATIONS IMMEDIATELY

        If rec.etx_found = True Or recCount >= numRecs Then
            sendByte(3)
            delay(100)
            clearRxBuffer()
            GoTo disconMe
        End If

        If ack_count >= max_interval Then
            max_interval = 20
            sendByte(6)
            ack_count = 0
        End If

        GoTo Lab_GetNextString

disconMe:

        disconnectComms()

        return_string = ""

        For i = 1 To capList.Count
            return_string = return_string & capList(i - 1)
            return_string = return_string & "|"
        Next

        Return return_string

    End Function

    ''' <summary>
    ''' A failed Open is reported as False after closing the port, leaving it ready for the next
    ''' attempt.
    ''' </summary>
    Private Function connectComms() As Boolean

        Try
            SP_SIP.Open()
            Return True

        Catch ex As Exception
            disconnectComms()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Close errors are swallowed, so every download path can finish and return its collected
    ''' lines.
    ''' </summary>
    Private Sub disconnectComms()

        'PREP TI-J FOR SIP
        Try
            If SP_SIP Is Nothing = False Then SP_SIP.Close()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only element 0 of the two-element array is written. The value passes through Chr, so byte 3
    ''' goes out as character 3. Any write failure, such as a closed port, returns False.
    ''' </summary>
    Private Function sendByte(ByVal byteToSend As Integer) As Boolean

        Dim sendByteArray(1) As Char
        sendByteArray(0) = Chr(byteToSend)

        Try
            SP_SIP.Write(sendByteArray, 0, 1)
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Polls the port up to 500 times with delay(25) between polls. The counter is not reset after
    ''' data arrives, so the poll limit covers the whole message. Each read takes at most the
    ''' characters still missing. Example: maxChars 20, with 12 bytes received then 15 available,
    ''' the second read takes 8, the total reaches 20 and the string is returned.
    ''' </summary>
    Private Function getRxString(ByVal maxChars As Byte) As String

        Dim bytesRead As Short
        ' Each read starts at index 0, so the buffer holds only the latest chunk; capString
        ' accumulates the whole message.
        Dim [cstr](maxChars * 2) As Byte
        Dim charsTotal As Byte = 0
        Dim currChar As Byte
        Dim lastCheckSum As Byte
        Dim capString As String

        Dim break As Integer = 0
        Dim maxCycles As Integer = 500
        capString = ""

Lab_WaitForData:

        While break < maxCycles

            bytesRead = SP_SIP.BytesToRead
            If bytesRead > 0 Then

                If bytesRead > maxChars - charsTotal Then bytesRead = maxChars - charsTotal
                SP_SIP.Read([cstr], 0, bytesRead)

                'ADJUST AND TRACK NUMBER OF CHARS EXPECTED VS RECEIVED
                charsTotal = charsTotal + bytesRead

                ' A bare termination message is recognised only when the running total is exactly
                ' 3. It is then returned as "ETX" rather than as text.
                If charsTotal = 3 Then
                    If [cstr](0) = 3 And [cstr](1) = 13 And [cstr](2) = 10 Then
                        Return "ETX"
                    End If
                End If

                GoTo Lab_parsing

            End If

            break = break + 1
            delay(25)

        End While

Lab_parsing:

        'IN CASE OF NO DATA AFTER MAX TIME - RETURN ERROR
        If break >= maxCycles Then Return "ERROR"

        ' Appends the chunk only when the total has grown since the last append. This keeps a
        ' chunk from being added twice.
        If lastCheckSum >= charsTotal Then GoTo Lab_CheckTotal
        lastCheckSum = charsTotal

        For currChar = 1 To bytesRead
            capString = capString & Chr([cstr](currChar - 1))
        Next

        'WHENEVER MULTIPLE DOWNLOADS REQUESTED, THE PM SENDS CR + LF AFTER MESSAGE, SO THIS IS ADDL CONDITION FOR
        'EXITING WHENEVER CHECKSUM DOES NOT MATCH
        If dlMult = False Then
            ' Without dlMult, a chunk ending in line feed (10) finishes the message before
            ' maxChars is reached.
            If [cstr](bytesRead - 1) = 10 Then GoTo Lab_RxComplete
        End If

Lab_CheckTotal:

        ' Otherwise it keeps polling until the expected length has arrived.
        If charsTotal < maxChars Then GoTo Lab_WaitForData

Lab_RxComplete:

        Return capString

    End Function

    ''' <summary>
    ''' Configures the port at 38400 baud, 8 data bits, no parity, one stop bit. The name is built
    ''' from the number, so 4 gives "COM4". It then identifies the unit and sets gModelType,
    ''' gModelVersMaj and gModelVersMin. It returns a "MODEL: …" line or a message starting with
    ''' "ERROR".
    ''' </summary>
    Private Function checkModel(ByVal portNumber As Byte) As String
        Dim goodParse As Boolean

        ' Properties such as PortName are set while the port is closed, so an open port from an
        ' earlier call is closed first.
        If SP_SIP.IsOpen = True Then SP_SIP.Close()

        SP_SIP.BaudRate = 38400
        SP_SIP.DataBits = 8
        SP_SIP.Parity = Ports.Parity.None
        SP_SIP.StopBits = Ports.StopBits.One
        SP_SIP.PortName = "COM" & portNumber

        goodParse = connectComms()
        If goodParse = False Then Return "ERROR - CANNOT CONNECT TO PORT"

        'FLUSH IN CASE OF PREV REPEAT OR OTHER SESSION
        sendByte(3) 'determines whether repeater in use

        sendByte(3) 'used to flush repeater if in use

        ' Both pauses give the unit time to settle before the identification request and before
        ' its reply is read.
        delay(1500)

        goodParse = sendByte(31)

        If goodParse = False Then Return "ERROR - PROBLEM SENDING CHARS"

        delay(1500)

        Dim info As String = getRxString(40)
        If info = "ERROR" Or info = "ETX" Then Return "ERROR - NO RESPONSE"

        cleanString(info)

        If info.Contains("OBSAVEL PM VERSION") Or info.Contains("OBSAVEL SMART VERSION") Then

            ' Type 0 is chosen when the reply contains "PM"; any other accepted reply gives type
            ' 1. This drives column layout and read length in getRecords.
            If info.Contains("PM") Then

                gModelType = 0

            Else

                gModelType = 1

            End If

            Dim maj As Single
            Dim min As Byte
            Dim str_number As String

            ' Keeps the text from the last space onward and blanks out "#", "V" and "v". Example:
            ' "... V2.15" becomes "2.15", so the major number is 2.
            str_number = info.Remove(0, info.LastIndexOf(" "))
            str_number = str_number.Replace("#", " ")
            str_number = str_number.Replace("V", " ")
            str_number = str_number.Replace("v", " ")
            str_number = str_number.Trim
            goodParse = Single.TryParse(str_number, maj)
            If goodParse = False Then Return "ERROR - INVALID VERSION - " & str_number

            gModelVersMaj = CByte(Fix(maj))

            ' Keeps the digits after the last dot: "2.15" gives a minor number of 15. With no dot
            ' the whole number is kept, so "3" gives 3.
            str_number = str_number.Remove(0, str_number.LastIndexOf(".") + 1)

            goodParse = Byte.TryParse(str_number, min)
            If goodParse = False Then Return "ERROR - INVALID VERSION - " & str_number

            gModelVersMin = min

            ' Both numbers are zero-padded to two digits, e.g. "MODEL: MAJOR = 02 MINOR = 15".
            info = "MODEL: MAJOR = " & Format(gModelVersMaj, "00") & " MINOR = " & Format(gModelVersMin, "00")

        Else

            Return "ERROR - INVALID MODEL - " & info

        End If

        Return info

    End Function

    ''' <summary>
    ''' Discards pending input before a request so stale bytes are not parsed as a reply. Errors
    ''' such as a closed port are ignored.
    ''' </summary>
    Private Sub clearRxBuffer()

        Try
            SP_SIP.DiscardInBuffer()

        Catch ex As Exception

        End Try

    End Sub

End Class
