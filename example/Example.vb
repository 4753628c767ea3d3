' Prints the rows of PMClass's four calls, one row a line, for the meter on port COMn:
'   dotnet run --project example -- n [numRecs] [year month day hour minute second]
' numRecs (default -1, all) goes to getRecordsTier2 and the counted getRecords, the end date and
' time to the dated getRecords (default none, so back to the first record).
Module Example

    Sub Main(ByVal args() As String)

        Dim pm As New PMDLL.PMClass
        Dim portNumber As Byte = CByte(args(0))
        Dim numRecs As Integer = If(args.Length > 1, CInt(args(1)), -1)
        Dim endAt(5) As Integer

        For i As Integer = 0 To 5
            If args.Length > i + 2 Then endAt(i) = CInt(args(i + 2))
        Next

        printRows("getSummary", pm.getSummary(portNumber))
        printRows("getRecordsTier2", pm.getRecordsTier2(portNumber, numRecs))
        printRows("getRecords", pm.getRecords(portNumber, numRecs))
        printRows("getRecords to date", pm.getRecords(portNumber, endAt(0), endAt(1), endAt(2), endAt(3), endAt(4), endAt(5)))

    End Sub

    Private Sub printRows(ByVal title As String, ByVal rows As String)

        Console.WriteLine("== " & title)
        For Each row As String In rows.Split("|"c)
            If row <> "" Then Console.WriteLine(row)
        Next

    End Sub

End Module
