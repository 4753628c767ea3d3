' Each test writes the meter's memory, starts the meter stand-in on a port of its own and runs
' one of PMClass's calls against it, as the farm program does.
Public Class PMClassTests

    Private Const PM_MODEL As String = "OBSAVEL PM VERSION #V2.15"
    Private Const PM_HEAD As String = "MODEL: MAJOR = 02 MINOR = 15|SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,PQUAL|"
    Private Const SUMMARY_HEAD As String = "MODEL: MAJOR = 02 MINOR = 15|SESSION,FARM_ID,PADD_ID,REC_COUNT,AVG_HT,CONST,MULT,DL_COUNT|"
    Private Const INVALID_SUMMARY As String = "ERROR - INVALID SUMMARY STRING|"

    ' 15/06/24 09:30:15, 15/06/24 08:00:00 and 14/06/24 17:05:09, newest first as the meter keeps them.
    Private Const REC_1 As String = "R101,A,8,12,1637783439,-3745.1234,17512.5000,90,46,0,0"
    Private Const REC_2 As String = "R102,A,7,-1,1637777408,-3745.2210,17512.6003,180,51,0,0"
    Private Const REC_3 As String = "R103,V,0,14,1637683529,3745.2389,-17512.6170,270,30,0,0"
    Private Const REC_4 As String = "R104,A,9,8,1637553700,-3745.3000,17512.7000,0,0,0,0"
    Private Const ROW_1 As String = "101,A,8,12,150624,093015,-37.752057,175.208333,90,8.5,0|"
    Private Const ROW_2 As String = "102,A,7,-1,150624,080000,-37.753683,175.210005,180,9.4,0|"
    Private Const ROW_3 As String = "103,V,0,14,140624,170509,37.753982,-175.210283,270,5.6,0|"

    ' Runs job with the stand-in on COMn, these lines being its data file.
    Private Function runMeter(ByVal portNumber As Byte, ByVal job As Func(Of PMDLL.PMClass, String),
                              ByVal ParamArray lines() As String) As String

        Dim dataFile As String = "meter" & portNumber & ".txt"
        File.WriteAllLines(dataFile, lines)

        Using meter As New Meter.CLASS_meter(portNumber, dataFile)
            Return job(New PMDLL.PMClass)
        End Using

    End Function

    <Fact>
    Public Sub summariesOfEachPaddock()

        Assert.Equal(SUMMARY_HEAD & "101,7,1,240,8.5,100,50,2|102,7,2,180,11,100,50,1|",
                     runMeter(11, Function(pm) pm.getSummary(11), PM_MODEL, "S101,7,1,240,8.5,100,50,2", "S102,7,2,180,11,100,50,1"))

    End Sub

    <Fact>
    Public Sub recordsOfTier2Unit()

        Assert.Equal(PM_HEAD & ROW_1 & ROW_2 & ROW_3,
                     runMeter(12, Function(pm) pm.getRecordsTier2(12, -1), PM_MODEL, REC_1, REC_2, REC_3))

    End Sub

    ' 23 records, so the download runs past the ACK after the first record and the one 20 later.
    <Fact>
    Public Sub bulkRecordsOfPMMeter()

        Dim lines As New List(Of String) From {PM_MODEL}
        Dim rows As String = PM_HEAD

        For session As Integer = 1 To 23
            lines.Add("R" & session & ",A,8,12,1637783439,-3745.1234,17512.5000,90,46,0,0")
            rows = rows & session & ",A,8,12,150624,093015,-37.752057,175.208333,90,8.5,0|"
        Next

        Assert.Equal(rows, runMeter(13, Function(pm) pm.getRecords(13, -1), lines.ToArray))

    End Sub

    <Fact>
    Public Sub bulkRecordsOfSmartMeter()

        Assert.Equal("MODEL: MAJOR = 01 MINOR = 03|SESSION,FIX,SATS,HEIGHT,DATE,TIME,LAT,LONG,HDG,SPEED,TYPE,FLOW-RATE,APP-RATE|" &
                     "5,A,9,20,150624,093015,-37.752057,175.208333,90,8.5,LIQUID,4.5,1.5|" &
                     "6,A,9,21,150624,080000,-37.753683,175.210005,358,9.4,GRANULAR,25.5,0.0|" &
                     "7,V,0,22,140624,170509,37.753982,-175.210283,270,5.6,UNKNOWN,0.0,0.1|",
                     runMeter(14, Function(pm) pm.getRecords(14, -1), "OBSAVEL SMART VERSION #V1.03",
                              "R5,A,9,20,1637783439,-3745.1234,17512.5000,90,46,1,11535",
                              "R6,A,9,21,1637777408,-3745.2210,17512.6003,358,51,2,65280",
                              "R7,V,0,22,1637683529,3745.2389,-17512.6170,270,30,7,1"))

    End Sub

    ' The stop compares field by field: 15/06 08:00:00 is after 14/06 20:00:00 though its hour is
    ' earlier; 14/06 17:05:09 is the first record at or before it, and the last row.
    <Fact>
    Public Sub bulkRecordsBackToDate()

        Assert.Equal(PM_HEAD & ROW_1 & ROW_3,
                     runMeter(15, Function(pm) pm.getRecords(15, 2024, 6, 14, 20, 0, 0), PM_MODEL, REC_1, REC_2, REC_3, REC_4))

    End Sub

    ' Out of range summaries each give an error row and are ACKed past; a summary that is no
    ' summary is NAKed twice, giving three error rows, then ACKed past.
    <Fact>
    Public Sub badSummaries()

        Assert.Equal(SUMMARY_HEAD & "101,7,1,240,8.5,100,50,2|" & INVALID_SUMMARY & INVALID_SUMMARY & INVALID_SUMMARY & INVALID_SUMMARY &
                     INVALID_SUMMARY & INVALID_SUMMARY & INVALID_SUMMARY & "107,7,7,0,0,9999,999,0|",
                     runMeter(16, Function(pm) pm.getSummary(16), PM_MODEL, "S101,7,1,240,8.5,100,50,2",
                              "S65536,7,2,180,11,100,50,1", "S103,7,3,65536,11,100,50,1", "S104,7,4,180,11,10000,50,1",
                              "S105,7,5,180,11,100,1000,1", "S106,7,6,1x,11,100,50,1", "S107,7,7,0,0,9999,999,0"))

    End Sub

    ' The count limit counts the record with height -1, which is left out of the rows.
    <Fact>
    Public Sub bulkRecordsToCount()

        Assert.Equal(PM_HEAD & ROW_1 & ROW_3,
                     runMeter(17, Function(pm) pm.getRecords(17, 3), PM_MODEL, REC_1, REC_2, REC_3, REC_4))

    End Sub

    <Fact>
    Public Sub portOrModelFails()

        Assert.Equal("ERROR - CANNOT CONNECT TO PORT|", New PMDLL.PMClass().getSummary(18))
        Assert.Equal("ERROR - INVALID MODEL - OBSAVEL XYZ VERSION #V1.00|",
                     runMeter(19, Function(pm) pm.getRecords(19, -1), "OBSAVEL XYZ VERSION #V1.00", REC_1))

    End Sub

End Class
