' Provides shared settings and helpers for a program that stores IPv4 connection and host data in
' Access database files. IP addresses and timestamps are packed into integers (IPtoInt,
' TimetoInts) so they fit Integer columns of the tables the MDB_CRTDATABASE functions create;
' InttoIP and InttoTimes turn them back into text for display. MdbExecuteNonQuery and
' MdbDataAdapterFill each open their own connection from a file path, so callers hold no
' connection state. Every helper catches its own exceptions and reports them through ErrorSave,
' which writes a dated text file and keeps the latest severe error in ErrorText.
Imports System.Data.OleDb
Imports System.Net

Module Module1

    Public SettingIniPathName As String
    Public MdbPath As String
    Public MdbDnsPath As String
    Public MdbHostnamePath As String
    Public LogPath As String
    Public HtmlPath As String
    Public LogDirectory As String
    Public MdbDirectory As String
    Public MyIpString As String
    Public HtmlDirectory As String
    Public ExceptionIpString As String

    Public AggregateShort As Integer = 5
    Public AggregateLong As Integer = 30

    Public SaveAllLog As Boolean = False

    Public UdpPort As String = "514"
    Public PacketCaptureEnable As Boolean = False
    Public RouterIp As String = ""
    Public LogDeleteDay As Integer = 0 '0:なし 1:1日 2:1週間 ...
    Public RouterType As Integer = 0  '0:Fresbox 1:CNF-TXRT01D  2:NEC827GX 3:Synology 4:eBBsecure 5:JCM-BB 
    Public DebugFlg As Boolean = False
    Public ErrorLogSaveFlg As Boolean = False
    Public DispLogFlg As Boolean = True
    Public LoadStartFlg As Boolean = False
    Public LogPsMax As Integer = 500  '処理件数の上限
    Public PrvSearchInterval As Integer = 5
    Public GlbSearchInterval As Integer = 80
    Public PrvDeleteInterval As Integer = 70
    Public GlbDeleteInterval As Integer = 70
    Public MacTableDeleteInterval As Integer = 24
    Public DnsHostTableDeleteInterval As Integer = 70

    Public MyIpOmitFlg As Boolean = True
    Public MakeHtmlFlg As Integer = 0  '0:MakeHtmlを実行しない、1:Full版、2:Lite版、3Lite保存のみ
    Public HtmlIpFlg As Boolean = True
    Public HtmlNameFlg As Boolean = True
    Public HtmlMacFlg As Boolean = True
    ''' <summary>
    ''' Html1 opens a page that reloads itself every 60 seconds and declares Shift_JIS text; Html2
    ''' closes the body and html elements that Html1 opens.
    ''' </summary>
    Public Html1 As String = "<html lang=""ja""> <head><title>アクセス状況</title><meta http-equiv=""Refresh"" content=""60""><meta http-equiv=""Content-Type"" content=""text/html; charset=Shift_Jis""></head><body>"
    Public Html2 As String = "</body></html>"
    Public FontSize As Single = 9

    ''' <summary>
    ''' Holds only the most recent error passed to ErrorSave with sw = 1, prefixed by its time; each
    ''' such call overwrites it.
    ''' </summary>
    Public ErrorText As String

    Public HelpText As String
    Public ExceptionIp() As Integer

    '自分のIPアドレスを取得
    Public Function GetMyIp(ByVal ip As String) As String

        Dim hostname As String
        Dim ipList As System.Net.IPAddress()
        Dim myip As String = ""
        Dim saki() As Integer
        Dim i As Integer

        hostname = System.Net.Dns.GetHostName()
        ipList = System.Net.Dns.GetHostAddresses(hostname)
        If ipList.Length > 0 Then
            Dim ii As Integer
            Dim tmpip As String
            Dim tmp1 As Integer
            Dim len As Integer
            ReDim saki(ipList.Length)
            For i = 0 To ipList.Length - 1
                tmpip = ipList(i).ToString
                len = tmpip.Length
                If ip.Length < len Then len = ip.Length
                ' An address scores the length over which it agrees with ip from the start: up to
                ' the first mismatch, or the whole shorter length.
                saki(i) = len
                For ii = 0 To len - 1
                    If ip(ii) <> tmpip(ii) Then
                        saki(i) = ii
                        Exit For
                    End If
                Next
                ' tmp1 starts at 0, so a score of 0 never wins, and the strict comparison keeps
                ' the earlier address on a tie.
                If saki(i) > tmp1 Then
                    myip = tmpip
                    tmp1 = saki(i)
                End If
            Next
        End If
        Return myip

    End Function

    ''' <summary>
    ''' Native ARP lookup: DestIP takes the four address bytes in network order read as one Integer,
    ''' pMacAddr receives the hardware address, and PhyAddrLen passes the buffer size in and gets
    ''' the written length back.
    ''' </summary>
    Private Declare Function SendARP Lib "iphlpapi.dll" ( _
        ByVal DestIP As Integer, _
        ByVal SrcIP As Integer, _
        ByVal pMacAddr() As Byte, _
        ByRef PhyAddrLen As Integer) As Integer


    'IPアドレスをIntに型変換
    Public Function IPtoInt(ByVal IP As String) As Integer
        If IP = "" Then
            Return 0
        End If
        Try
            Dim ipByte() As Byte = System.Net.IPAddress.Parse(IP.Trim()).GetAddressBytes()
            If ipByte.Length = 4 Then
                ' BitConverter reads bytes in machine order, so the octets are reversed before
                ' conversion to put the first octet in the most significant byte on a
                ' little-endian machine.
                Dim ipByteRev(3) As Byte
                ipByteRev(0) = ipByte(3)
                ipByteRev(1) = ipByte(2)
                ipByteRev(2) = ipByte(1)
                ipByteRev(3) = ipByte(0)
                Return BitConverter.ToInt32(ipByteRev, 0)
            Else
                Return 0
            End If

        Catch ex As Exception
            ErrorSave(1, "IPtoInt(" & IP & "): " & ex.ToString)
            Return 0

        End Try

    End Function

    'Int をIPアドレスに型変換
    Public Function InttoIP(ByVal IIP As Integer) As String
        Try
            Dim tmpb() As Byte = BitConverter.GetBytes(IIP)
            Dim tmpb2(3) As Byte
            tmpb2(0) = tmpb(3)
            tmpb2(1) = tmpb(2)
            tmpb2(2) = tmpb(1)
            tmpb2(3) = tmpb(0)
            Return New IPAddress(tmpb2).ToString

        Catch ex As Exception
            ErrorSave(1, "InttoIP(" & IIP.ToString & "): " & ex.ToString)
            Return ""
        End Try

    End Function

    'MacAddressを取得
    Public Function GetMacAddressString(ByVal IP As String) As String
        Try
            Dim target As IPAddress
            target = IPAddress.Parse(IP.Trim())
            Dim macAddr(5) As Byte
            ' Unlike IPtoInt, the address bytes are not reversed here because SendARP expects them
            ' in network order; the return code of SendARP is not checked, so the string reflects
            ' whatever the buffer holds afterward.
            Call SendARP(BitConverter.ToInt32(target.GetAddressBytes(), 0), _
                0, macAddr, macAddr.Length)
            ' Formats the six bytes as hyphen-separated hex pairs.
            Return BitConverter.ToString(macAddr)
        Catch ex As Exception
            ErrorSave(1, "GetMacAddressString(" & IP & "): " & ex.ToString)
            Return ""
        End Try

    End Function

    '日時を数値に変換
    Public Function TimetoInts(ByVal D As Date) As String
        Dim ID As Integer = 0
        Try
            ID = D.Day * 1000000 + D.Hour * 10000 + D.Minute * 100 + D.Second
        Catch ex As Exception
        End Try
        Return ID.ToString
    End Function

    '日時の文字列を数値に変換
    Public Function TimestoInts(ByVal DateStr As String) As String
        Dim ID As Integer = 0
        Dim D As Date
        Try
            D = CDate(DateStr)
            ID = D.Day * 1000000 + D.Hour * 10000 + D.Minute * 100 + D.Second
        Catch ex As Exception
        End Try
        Return ID.ToString
    End Function

    '数値を日時に変換
    Public Function InttoTimes(ByVal ID As Integer) As String
        Dim D As Integer = ID \ 1000000
        Dim H As Integer = (ID Mod 1000000) \ 10000
        Dim M As Integer = (ID Mod 10000) \ 100
        Dim S As Integer = ID Mod 100
        Dim Dtstr As String

        Dim tmpdate As Date = Now
        Dim YY As Integer = tmpdate.Year
        Dim MM As Integer = tmpdate.Month
        Dim DD As Integer = tmpdate.Day

        ' A stored day earlier than today is taken as this month, a later day as last month, and
        ' an equal day as today.
        If DD > D Then
            Dtstr = YY.ToString & "/" & MM.ToString & "/" & D.ToString & " " & H.ToString & ":" & M.ToString & ":" & S.ToString

        Else
            If DD < D Then  '前月日
                If MM = 1 Then   '１月の場合
                    Dtstr = (YY - 1).ToString & "/12/" & D.ToString & " " & H.ToString & ":" & M.ToString & ":" & S.ToString
                Else
                    Dtstr = YY.ToString & "/" & (MM - 1).ToString & "/" & D.ToString & " " & H.ToString & ":" & M.ToString & ":" & S.ToString
                End If
            Else
                Dtstr = YY.ToString & "/" & MM.ToString & "/" & DD.ToString & " " & H.ToString & ":" & M.ToString & ":" & S.ToString
            End If
        End If

        Return Dtstr

    End Function

#Region "Mdbファイルの作成"

    ''' <summary>
    ''' Creates an Access file holding LogDataTable and returns True on success or when the file
    ''' already exists; an existing file's tables are not checked. A failure after db.Create can
    ''' leave the file on disk, so a later call returns True for it.
    ''' </summary>
    Function MDB_CRTDATABASE(ByVal filename As String) As Boolean
        Dim strData_Source As String

        MDB_CRTDATABASE = False

        If System.IO.File.Exists(filename) Then
            MDB_CRTDATABASE = True
            Exit Function
        End If

        ' Engine Type 5 selects the Access 2000 file format.
        strData_Source = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                         "Data Source=" & filename & ";" & _
                         "Jet OLEDB:Engine Type=5;"

        Dim db As New ADOX.Catalog

        Dim tb As ADOX.Table
        Try

            'データベースの作成
            db.Create(strData_Source)
            'テーブルの作成
            tb = New ADOX.Table
            With tb
                .Name = "LogDataTable"
                'フィールドの作成
                .Columns.Append("label", ADOX.DataTypeEnum.adWChar, 1)
                .Columns.Append("lan", ADOX.DataTypeEnum.adWChar, 1)
                .Columns.Append("tcp_udp", ADOX.DataTypeEnum.adWChar, 1)
                .Columns.Append("in_out", ADOX.DataTypeEnum.adWChar, 1)
                ' date_time, in_ip and out_ip are Integer columns, so they hold the packed values
                ' from TimetoInts and IPtoInt; date_time gets the only index.
                .Columns.Append("date_time", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("in_ip", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("in_port", ADOX.DataTypeEnum.adSmallInt)
                .Columns.Append("out_ip", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("out_port", ADOX.DataTypeEnum.adSmallInt)
                'インデックスの作成
                .Indexes.Append("date_time", "date_time")
            End With
            db.Tables.Append(tb)

            '終了
            MDB_CRTDATABASE = True

        Catch ex As Exception
            ErrorSave(1, "MDB_CRTDATABASE: " & ex.ToString)
            MsgBox(ex.ToString)
        End Try
        ' db.Create leaves the catalog holding an open connection to the new file; it is closed
        ' here whether or not table creation succeeded.
        If db.ActiveConnection IsNot Nothing Then db.ActiveConnection.Close()
        db = Nothing

    End Function


    ''' <summary>
    ''' Same create-if-missing pattern as MDB_CRTDATABASE, for a single DNSQueryTable with host
    ''' name, packed time and packed address.
    ''' </summary>
    Function MDB_CRTDATABASE2(ByVal filename As String) As Boolean
        Dim strData_Source As String

        MDB_CRTDATABASE2 = False

        If System.IO.File.Exists(filename) Then
            MDB_CRTDATABASE2 = True
            Exit Function
        End If

        strData_Source = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                         "Data Source=" & filename & ";" & _
                         "Jet OLEDB:Engine Type=5;"

        Dim db As New ADOX.Catalog
        Dim tb As ADOX.Table
        Try
            'データベースの作成
            db.Create(strData_Source)
            'テーブルの作成
            tb = New ADOX.Table
            With tb
                .Name = "DNSQueryTable"
                'フィールドの作成
                .Columns.Append("host_name", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("date_time", ADOX.DataTypeEnum.adInteger)

                .Columns.Append("in_ip", ADOX.DataTypeEnum.adInteger)
            End With
            db.Tables.Append(tb)

            '終了
            MDB_CRTDATABASE2 = True

        Catch ex As Exception
            ErrorSave(1, "MDB_CRTDATABASE: " & ex.ToString)
            MsgBox(ex.ToString)
        End Try
        If db.ActiveConnection IsNot Nothing Then db.ActiveConnection.Close()
        db = Nothing

    End Function


    ''' <summary>
    ''' Same create-if-missing pattern, building the three tables HostDt, IpMacDhcpDt and DnsHostDt
    ''' in one new file; an error stops at the table that failed and returns False.
    ''' </summary>
    Function MDB_CRTDATABASE3(ByVal filename As String) As Boolean
        Dim strData_Source As String

        MDB_CRTDATABASE3 = False

        If System.IO.File.Exists(filename) Then
            MDB_CRTDATABASE3 = True
            Exit Function
        End If

        strData_Source = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                         "Data Source=" & filename & ";" & _
                         "Jet OLEDB:Engine Type=5;"

        Dim db As New ADOX.Catalog
        Dim tb As ADOX.Table

        Try
            'データベースの作成
            db.Create(strData_Source)

            'テーブルの作成 HostDt
            tb = New ADOX.Table
            With tb
                .Name = "HostDt"
                'フィールドの作成
                .Columns.Append("ipval", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("host_name", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("mac_address", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("cleate_time", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("delete_time", ADOX.DataTypeEnum.adInteger)
            End With
            db.Tables.Append(tb)

            'テーブルの作成 IpMacDhcpDt
            tb = New ADOX.Table
            With tb
                .Name = "IpMacDhcpDt"
                'フィールドの作成
                .Columns.Append("ipval", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("mac_address", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("cleate_time", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("delete_time", ADOX.DataTypeEnum.adInteger)
            End With
            db.Tables.Append(tb)

            'テーブルの作成 DnsHostDt
            tb = New ADOX.Table
            With tb
                .Name = "DnsHostDt"
                'フィールドの作成
                .Columns.Append("ipval", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("host_name", ADOX.DataTypeEnum.adVarWChar)
                .Columns.Append("cleate_time", ADOX.DataTypeEnum.adInteger)
                .Columns.Append("delete_time", ADOX.DataTypeEnum.adInteger)
            End With
            db.Tables.Append(tb)
            '終了
            MDB_CRTDATABASE3 = True

        Catch ex As Exception
            ErrorSave(1, "MDB_CRTDATABASE: " & ex.ToString)
            MsgBox(ex.ToString)
        End Try
        If db.ActiveConnection IsNot Nothing Then db.ActiveConnection.Close()
        db = Nothing
    End Function

#End Region

    'Mdbデータベース操作:更新系クエリ
    Public Function MdbExecuteNonQuery(ByVal FileName As String, ByVal Str As String) As Boolean
        Dim Con2 As New OleDbConnection

        Dim Cmd2 As New OleDbCommand

        Try
            Con2.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & FileName
            Cmd2.Connection = Con2
            Con2.Open()
            Cmd2.CommandText = Str
            Cmd2.ExecuteNonQuery()

            MdbExecuteNonQuery = True

        Catch ex As Exception
            MsgBox(ex.ToString)
            ErrorSave(1, "MdbExecuteNonQuery(" & Str & "): " & ex.ToString)
            MdbExecuteNonQuery = False
        Finally
            If Not Con2 Is Nothing Then
                Con2.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Appends the rows returned by Str to the caller's Dt; Fill opens and closes its own
    ''' connection. Returns True unless an exception occurs, in which case a message box is shown
    ''' and the error is logged.
    ''' </summary>
    Public Function MdbDataAdapterFill(ByVal FileName As String, ByVal Str As String, ByVal Dt As DataTable) As Boolean
        Dim sConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & FileName
        MdbDataAdapterFill = True
        Try
            Using da As New OleDbDataAdapter(Str, sConnectionString)
                da.Fill(Dt)
            End Using
        Catch ex As Exception
            MdbDataAdapterFill = False
            MsgBox(ex.ToString, , "エラー")
            ErrorSave(1, "MdbDataAdapterFill(" & Str & "): " & ex.ToString)
        End Try
    End Function

    'エラーログを保存する
    Public Sub ErrorSave(ByVal sw As Integer, ByVal str As String)
        If ErrorLogSaveFlg AndAlso (DebugFlg Or (sw = 1)) Then
            Dim LogFilePathName As String
            Do
                Try
                    ' One file per day, named after the product and the current date, kept in the
                    ' folder held by SettingIniPathName and appended to.
                    LogFilePathName = SettingIniPathName & "\" & Application.ProductName & "_Err" & Now.ToString("yyyyMMdd") & ".txt"
                    Dim sw2 As New System.IO.StreamWriter(LogFilePathName, True, System.Text.Encoding.Default)
                    sw2.WriteLine(Now.ToString() & " " & str)
                    sw2.Close()
                Catch ex As Exception

                End Try
                ' The Do loop runs exactly once; any failure to open or write the file is
                ' swallowed so logging never raises.
                Exit Do
            Loop
        End If
        If sw = 1 Then
            ErrorText = Now.ToString & vbCrLf & str
        End If
    End Sub

End Module
