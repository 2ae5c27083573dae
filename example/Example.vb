' Plays the rest of SyslogReceive2 for its shared module, Module1: makes the database files in
' FOLDER, stores a LogDataTable row for each IP given, and prints the rows back with each address's
' MAC address and the own address facing it.
' Start: MONO_IOMAP=all mono example/bin/Debug/net48/Example.exe FOLDER IP...
Module Example

    Sub Main(ByVal args() As String)
        Directory.CreateDirectory(args(0))
        SettingIniPathName = args(0)
        MdbPath = Path.Combine(args(0), "LogData.mdb")
        MdbDnsPath = Path.Combine(args(0), "DnsQuery.mdb")
        MdbHostnamePath = Path.Combine(args(0), "Hostname.mdb")
        ErrorLogSaveFlg = True

        MDB_CRTDATABASE(MdbPath)
        MDB_CRTDATABASE2(MdbDnsPath)
        MDB_CRTDATABASE3(MdbHostnamePath)

        ' Only integers go into the SQL: no text from the command line.
        For Each ip In args.Skip(1)
            ErrorText = Nothing
            Dim inIp As Integer = IPtoInt(ip)
            If ErrorText IsNot Nothing Then Console.WriteLine(ErrorText)
            MdbExecuteNonQuery(MdbPath, "INSERT INTO LogDataTable (in_ip, date_time) VALUES (" & inIp & ", " & TimetoInts(Now) & ")")
        Next

        Dim dt As New DataTable
        MdbDataAdapterFill(MdbPath, "SELECT in_ip, date_time FROM LogDataTable", dt)
        For Each row As DataRow In dt.Rows
            Dim ip As String = InttoIP(row("in_ip"))
            Console.WriteLine(ip & vbTab & InttoTimes(row("date_time")) & vbTab & GetMacAddressString(ip) & vbTab & GetMyIp(ip))
        Next
    End Sub

End Module
