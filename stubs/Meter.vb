' STAND-IN FOR THE METER. The pasture meter is a device that isn't here, so this console program
' plays it, in the formats written down in src/PMModule.vb. Started with a port number n and a
' data file, it makes "COMn" in its working directory, a socat pty link that PMClass opens as the
' port, answers each byte it is sent and runs until it is stopped:
'   dotnet run --project stubs -- 5 stubs/sample.txt
' The data file is the meter's memory: its first line that is not empty is the model reply, each
' line that starts with S a summary and each that starts with R a text record, sent in the file's
' order with ETX on the last of each and CR LF on every line. Every answer comes from that file
' and the bytes sent.
Module Meter

    Sub Main(ByVal args() As String)

        Dim stopped As New Threading.ManualResetEvent(False)
        Dim onStop As Action(Of PosixSignalContext) = Sub(context)
                                                          context.Cancel = True
                                                          stopped.Set()
                                                      End Sub

        ' socat ends with the stand-in, on Ctrl+C as on kill.
        Using on_int As PosixSignalRegistration = PosixSignalRegistration.Create(PosixSignal.SIGINT, onStop),
                on_term As PosixSignalRegistration = PosixSignalRegistration.Create(PosixSignal.SIGTERM, onStop),
                meter As New CLASS_meter(CByte(args(0)), args(1))

            Console.WriteLine("Meter on COM" & args(0) & " until stopped (Ctrl+C)")
            stopped.WaitOne()

        End Using

    End Sub

End Module

Public Class CLASS_meter
    Implements IDisposable

    Private link As String
    Private socat As Process
    Private port As SerialPort
    Private reader As Threading.Thread
    Private running As Boolean = True

    Private model_reply As String = ""
    Private summaries As New List(Of String)
    Private records As New List(Of String)
    Private bulk_records As New List(Of Byte())

    ' The request being answered ("S", "U" or 14, 0 when the exchange is over) and the index of
    ' the item last sent.
    Private request As Integer = 0
    Private idx As Integer

    Public Sub New(ByVal portNumber As Byte, ByVal dataFile As String)

        For Each line As String In File.ReadAllLines(dataFile)
            line = line.Trim
            If line = "" Then Continue For

            If model_reply = "" Then
                model_reply = line
            ElseIf line.StartsWith("S") Then
                summaries.Add(line)
            ElseIf line.StartsWith("R") Then
                records.Add(line)
            End If
        Next

        For Each line As String In records
            bulk_records.Add(packRecord(line))
        Next

        link = "COM" & portNumber
        File.Delete(link)
        File.Delete(link & ".meter")

        socat = Process.Start("socat", "pty,link=" & link & ",raw,echo=0 pty,link=" & link & ".meter,raw,echo=0")
        While File.Exists(link) = False Or File.Exists(link & ".meter") = False
            If socat.HasExited Then Throw New IOException("socat could not make " & link)
            Threading.Thread.Sleep(20)
        End While

        port = New SerialPort(link & ".meter", 38400, Parity.None, 8, StopBits.One)
        port.ReadTimeout = 100
        port.Open()

        reader = New Threading.Thread(AddressOf answerBytes)
        reader.IsBackground = True
        reader.Start()

    End Sub

    ' A text record packed as the bulk record that convert_short_rec (src/PMModule.vb) reads, for
    ' the model type that the reply names: SMART, or else PM.
    Private Function packRecord(ByVal line As String) As Byte()

        Dim fields() As String = line.Substring(1).Split(","c)
        Dim rec As New List(Of Byte)

        rec.Add(CByte(fields(0)))
        rec.Add(CByte(AscW(fields(1))))
        rec.Add(CByte(fields(2)))
        rec.Add(CByte(CInt(fields(3)) And 255))
        rec.AddRange(bigEndian(CLng(fields(4)), 4))
        rec.AddRange(bigEndian(CLng(Decimal.Parse(fields(5), CultureInfo.InvariantCulture) * 10000), 4))
        rec.AddRange(bigEndian(CLng(Decimal.Parse(fields(6), CultureInfo.InvariantCulture) * 10000), 4))
        rec.Add(CByte(CInt(fields(7)) \ 2))
        rec.Add(CByte(fields(8)))

        If model_reply.Contains("SMART") Then
            rec.Add(CByte(fields(9)))
            rec.AddRange(bigEndian(CLng(fields(10)), 2))
        Else
            rec.Add(13)
            rec.Add(10)
        End If

        Return rec.ToArray

    End Function

    Private Function bigEndian(ByVal value As Long, ByVal count As Integer) As Byte()

        Dim bytes(count - 1) As Byte

        For i As Integer = count - 1 To 0 Step -1
            bytes(i) = CByte(value And 255)
            value = value >> 8
        Next

        Return bytes

    End Function

    Private Sub answerBytes()

        Dim b As Integer

        While running

            Try
                b = port.ReadByte()
            Catch ex As TimeoutException
                Continue While
            Catch ex As Exception
                Exit While
            End Try

            Select Case b
                Case 31
                    send(model_reply & vbCrLf)
                Case 3
                    request = 0
                Case Asc("S"), Asc("U")
                    request = b
                    idx = 0
                    sendText()
                Case 14
                    request = b
                    idx = -1
                    sendBulk(1)
                Case 6
                    If request = 14 Then
                        sendBulk(20)
                    ElseIf request <> 0 Then
                        idx = idx + 1
                        sendText()
                    End If
                Case 21
                    If request = Asc("S") Then sendText()
            End Select

        End While

    End Sub

    ' The summary or text record at idx, with ETX on the last one, or the end of data.
    Private Sub sendText()

        Dim items As List(Of String) = If(request = Asc("S"), summaries, records)

        If idx >= items.Count Then
            sendEnd()
        Else
            send(items(idx) & If(idx = items.Count - 1, Chr(3), "") & vbCrLf)
        End If

    End Sub

    ' The next count bulk records, with the end of data right after the last.
    Private Sub sendBulk(ByVal count As Integer)

        For i As Integer = 1 To count
            idx = idx + 1
            If idx >= bulk_records.Count Then
                sendEnd()
                Return
            End If

            port.Write(bulk_records(idx), 0, bulk_records(idx).Length)

            If idx = bulk_records.Count - 1 Then
                sendEnd()
                Return
            End If
        Next

    End Sub

    Private Sub sendEnd()

        send(Chr(3) & vbCrLf)
        request = 0

    End Sub

    Private Sub send(ByVal text As String)

        port.Write(text)

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        If running = False Then Return
        running = False

        reader.Join()
        port.Close()
        socat.Kill()
        socat.WaitForExit()
        File.Delete(link)
        File.Delete(link & ".meter")

    End Sub

End Class
