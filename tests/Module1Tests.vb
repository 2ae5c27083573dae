' Module1 holds its settings in shared fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets its own instance, so the constructor points Module1's shared settings at a fresh
''' random temp folder and resets its flags and ErrorText, and Dispose deletes that folder with
''' everything the test wrote.
''' </summary>
Public Class Module1Tests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Folder)
        SettingIniPathName = Folder
        ErrorLogSaveFlg = False
        DebugFlg = False
        ' Cleared so that a check on ErrorText sees only what the test's own calls set.
        ErrorText = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Asserts success first, so a failed query fails the test here rather than showing up later as
    ''' an empty table.
    ''' </summary>
    Private Function Fill(ByVal file As String, ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Assert.True(MdbDataAdapterFill(file, sql, dt))
        Return dt
    End Function

    Private Function ColumnNames(ByVal dt As DataTable) As String()
        Return dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
    End Function

    ''' <summary>
    ''' Error files match any prefix, then "_Err", today's date as yyyyMMdd, and ".txt".
    ''' </summary>
    Private Function ErrorLog() As String()
        Return Directory.GetFiles(Folder, "*_Err" & Now.ToString("yyyyMMdd") & ".txt")
    End Function

    <Fact>
    Public Sub GetMyIpFindsTheOwnAddressThatAgreesLongest()
        ' The first address the host name resolves to must be picked as the own address facing
        ' itself, and still be picked for a string that extends it by one character.
        Dim own As String = Net.Dns.GetHostAddresses(Net.Dns.GetHostName())(0).ToString
        Assert.Equal(own, GetMyIp(own))
        Assert.Equal(own, GetMyIp(own & "0"))
    End Sub

    <Fact>
    Public Sub IPtoIntAndInttoIPConvertEachOther()
        ' Surrounding spaces are accepted, and the octets pack high to low. As a VB Integer
        ' literal, &HC0A8010A is negative, so a first octet above 127 gives a negative number.
        Assert.Equal(&HC0A8010A, IPtoInt(" 192.168.1.10 "))
        Assert.Equal("192.168.1.10", InttoIP(&HC0A8010A))
    End Sub

    <Fact>
    Public Sub IPtoIntGivesZeroForEmptyIPv6AndInvalidAndLogsOnlyInvalid()
        ' Empty and IPv6 input give 0 and leave ErrorText unset. An octet over 255 also gives 0,
        ' but it records the call and its argument in ErrorText.
        Assert.Equal(0, IPtoInt(""))
        Assert.Equal(0, IPtoInt("fe80::1"))
        Assert.Null(ErrorText)
        Assert.Equal(0, IPtoInt("192.168.1.300"))
        Assert.Contains("IPtoInt(192.168.1.300)", ErrorText)
    End Sub

    ' .ci/run puts 192.0.2.77 in the ARP table; 192.0.2.78 is not there.
    <Fact>
    Public Sub GetMacAddressStringReadsTheArpTable()
        ' A listed address gives its MAC as dash-separated upper-case hex, an unlisted one gives
        ' all zeros, and an unparsable string gives an empty string and sets ErrorText.
        Assert.Equal("02-AB-CD-00-02-77", GetMacAddressString("192.0.2.77"))
        Assert.Equal("00-00-00-00-00-00", GetMacAddressString("192.0.2.78"))
        Assert.Equal("", GetMacAddressString("not an address"))
        Assert.Contains("GetMacAddressString(not an address)", ErrorText)
    End Sub

    <Fact>
    Public Sub TimesPackAsDayHourMinuteSecond()
        ' Year and month are dropped: day 15, hour 9, minute 5 and second 7 become 15 09 05 07.
        ' The string form packs the same way, and unparsable text gives "0".
        Assert.Equal("15090507", TimetoInts(New Date(2026, 12, 15, 9, 5, 7)))
        Assert.Equal("31235959", TimestoInts(New Date(2026, 1, 31, 23, 59, 59).ToString()))
        Assert.Equal("0", TimestoInts("not a date"))
    End Sub

    ' Each of the last 28 days, today among them, comes back in its own month: the day of this
    ' month below today's, the day of last month above it.
    <Fact>
    Public Sub InttoTimesInfersMonthAndYearFromToday()
        For daysBack = 0 To 27
            Dim d As Date = Now.AddDays(-daysBack)
            ' CInt turns the packed string into the integer kept in date_time, and the format
            ' string is the exact text expected back, with single-digit fields unpadded.
            Assert.Equal(d.ToString("yyyy'/'M'/'d H':'m':'s"), InttoTimes(CInt(TimetoInts(d))))
        Next
    End Sub

    <Fact>
    Public Sub EachDatabaseFileHoldsItsTables()
        Dim log As String = Path.Combine(Folder, "log.mdb")
        Assert.True(MDB_CRTDATABASE(log))
        Assert.Equal({"label", "lan", "tcp_udp", "in_out", "date_time", "in_ip", "in_port", "out_ip", "out_port"},
                     ColumnNames(Fill(log, "SELECT * FROM LogDataTable")))
        ' The files are SQLite underneath, so the index is found in sqlite_master by a CREATE
        ' statement that names [date_time].
        Assert.Equal(1, Fill(log, "SELECT * FROM sqlite_master WHERE type = 'index' AND tbl_name = 'LogDataTable' AND sql LIKE '%[date_time]%'").Rows.Count)

        Dim dns As String = Path.Combine(Folder, "dns.mdb")
        Assert.True(MDB_CRTDATABASE2(dns))
        Assert.Equal({"host_name", "date_time", "in_ip"}, ColumnNames(Fill(dns, "SELECT * FROM DNSQueryTable")))

        Dim host As String = Path.Combine(Folder, "host.mdb")
        Assert.True(MDB_CRTDATABASE3(host))
        Assert.Equal({"ipval", "host_name", "mac_address", "cleate_time", "delete_time"}, ColumnNames(Fill(host, "SELECT * FROM HostDt")))
        Assert.Equal({"ipval", "mac_address", "cleate_time", "delete_time"}, ColumnNames(Fill(host, "SELECT * FROM IpMacDhcpDt")))
        Assert.Equal({"ipval", "host_name", "cleate_time", "delete_time"}, ColumnNames(Fill(host, "SELECT * FROM DnsHostDt")))
    End Sub

    <Fact>
    Public Sub AnExistingFileIsLeftAsItIs()
        Dim file As String = Path.Combine(Folder, "old.mdb")
        IO.File.WriteAllText(file, "old")
        ' Each create call returns True for a file that already exists and leaves its content
        ' untouched.
        Assert.True(MDB_CRTDATABASE(file))
        Assert.True(MDB_CRTDATABASE2(file))
        Assert.True(MDB_CRTDATABASE3(file))
        Assert.Equal("old", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub RowsWrittenComeBackThroughFill()
        Dim log As String = Path.Combine(Folder, "log.mdb")
        MDB_CRTDATABASE(log)
        Assert.True(MdbExecuteNonQuery(log, "INSERT INTO LogDataTable (label, date_time, in_ip, in_port) VALUES ('A', 15090507, " & IPtoInt("10.0.0.1") & ", 514)"))
        Assert.True(MdbExecuteNonQuery(log, "INSERT INTO LogDataTable (label, date_time, in_ip, in_port) VALUES ('B', 16000000, " & IPtoInt("10.0.0.2") & ", 53)"))
        ' Only the port-53 row matches, so B becomes C and A is unchanged.
        Assert.True(MdbExecuteNonQuery(log, "UPDATE LogDataTable SET label = 'C' WHERE in_port = 53"))

        ' Ordering by the packed date_time puts 15090507 before 16000000.
        Dim dt As DataTable = Fill(log, "SELECT label, date_time, in_ip FROM LogDataTable ORDER BY date_time")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal({"A", "15090507", "10.0.0.1"}, {dt.Rows(0)("label"), dt.Rows(0)("date_time").ToString, InttoIP(dt.Rows(0)("in_ip"))})
        Assert.Equal({"C", "16000000", "10.0.0.2"}, {dt.Rows(1)("label"), dt.Rows(1)("date_time").ToString, InttoIP(dt.Rows(1)("in_ip"))})
    End Sub

    <Fact>
    Public Sub ErrorSaveWritesOnlyWhenItsFlagsSaySo()
        ' With ErrorLogSaveFlg off, nothing is written, but ErrorText still ends with a line break
        ' and the message.
        ErrorSave(1, "off")
        Assert.Empty(ErrorLog())
        Assert.EndsWith(vbCrLf & "off", ErrorText)

        ErrorLogSaveFlg = True
        ' Level 2 is not written while DebugFlg is off, and ErrorText keeps the earlier message.
        ErrorSave(2, "not debugging")
        Assert.Empty(ErrorLog())
        Assert.EndsWith(vbCrLf & "off", ErrorText)

        ' Level 1 needs only the save flag, and level 2 also needs DebugFlg. Both go into one
        ' file, each line holding a parseable timestamp, a space and the message.
        ErrorSave(1, "first")
        DebugFlg = True
        ErrorSave(2, "debugging")
        Dim lines As String() = IO.File.ReadAllLines(Assert.Single(ErrorLog()))
        Assert.Equal(2, lines.Length)
        Assert.EndsWith(" first", lines(0))
        Assert.EndsWith(" debugging", lines(1))
        Assert.True(Date.TryParse(lines(0).Substring(0, lines(0).Length - " first".Length), Nothing))
        Assert.EndsWith(vbCrLf & "first", ErrorText)
    End Sub

End Class
