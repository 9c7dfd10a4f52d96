' Runs a Windows service that polls networked scales and copies their sales into SQL Server.
' OnStart reads the connection string and a license line from files beside the executable, checks
' the license against a hash of the drive's volume serial, and starts up to three timers depending
' on what the DalbebexScale table lists. OnTimer2 downloads one receipt per pass from each active
' Model 3 scale, resuming after the largest receipt id already stored, and writes its lines into
' DalbebexSale. OnTimer3 pings every scale that is not switched off and records whether it
' answered. Each handler disables its own timer while it runs and re-enables it at the end, so
' ticks during a slow pass do not start another one.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Timers
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Management
Imports System.Security.Cryptography

Partial Public Class LanmeVan
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' For each scale that is not off, is Model 3 and is active, this finds where the download
    ''' should resume and asks GetTransactions for the next receipt. If the call returns "0x06", the
    ''' detail lines in trans_text.json become one batch of INSERTs. An exception anywhere ends the
    ''' pass for the remaining scales, but the timer is still re-enabled after the Catch.
    ''' </summary>
    Private Sub OnTimer2(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        ' Stopped for the whole pass, since downloads and inserts can outlast the 10 s interval
        ' set in OnStart.
        ATimer2.Enabled = False
        ' One connection serves every query of the pass and is opened and closed around each step.
        Dim dConn As New SqlClient.SqlConnection(ConStr)
        Try
            Dim i As Integer = 0
            Dim t As Integer = 0
            Dim SaleDate As String
            Dim Commands As String = ""
            Dim CommandParams As New List(Of SqlClient.SqlParameter)
            Dim GoodID As String = "0"
            Dim PluDesc As String = String.Empty
            Dim Code As String = String.Empty
            Dim ItemCode As String = String.Empty
            Dim RecID As String = "0"
            Dim Transactions As String = String.Empty
            dConn.Open()
            Dim dComm As New SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3) AND (Active = 1)", dConn)
            Dim oReader As SqlClient.SqlDataReader = dComm.ExecuteReader()
            ' Read is used only to learn whether any matching scale exists. The same query then
            ' runs again into a DataTable, so the loop below does not hold this reader open.
            oReader.Read()
            If oReader.HasRows Then
                ' The connection is left closed for Fill, which opens a closed connection itself
                ' and closes it again afterwards.
                dConn.Close()
                oReader.Close()
                Using scaleTable As New DataTable
                    Using scaleCommand As New SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3) AND (Active = 1)", dConn)
                        Using scaleAdapter As New SqlClient.SqlDataAdapter(scaleCommand)
                            scaleAdapter.Fill(scaleTable)
                        End Using
                    End Using
                    For Each scaleRow As DataRow In scaleTable.Rows
                        ' Counts the rows already stored for this scale by this download path,
                        ' which are the ones whose TotalBytes starts with "Cyvelin:".
                        Dim sComm = New SqlClient.SqlCommand("SELECT COUNT(0) AS IDRec FROM DalbebexSale WHERE (SUBSTRING(TotalBytes, 1, 8) = N'Cyvelin:') AND (ScaleNo = @ScaleNo)", dConn)
                        sComm.Parameters.AddWithValue("@ScaleNo", scaleRow("MasterAddress"))
                        dConn.Open()
                        Dim sReader As SqlClient.SqlDataReader = sComm.ExecuteReader()
                        sReader.Read()
                        If sReader.HasRows Then
                            ' COUNT always returns one row, so HasRows holds here. Zero stored
                            ' rows means nothing has been taken from this scale yet, and -1 is
                            ' passed as the starting id instead of a stored id plus one.
                            If sReader("IDRec") = 0 Then
                                Transactions = dllutil.GetTransactions(scaleRow("IpAddress").ToString(), "trans_text.json", -1)
                                dConn.Close()
                            Else
                                dConn.Close()
                                ' The remainder of TotalBytes after its eight-character prefix
                                ' "Cyvelin:" is sorted as a bigint, descending, so the first row
                                ' holds the largest stored receipt id. The next download starts one
                                ' past it: if the largest is 1045, 1046 is requested. A non-numeric
                                ' remainder makes CONVERT fail, and the outer Catch then ends the
                                ' pass for all remaining scales.
                                Dim sComm2 = New SqlClient.SqlCommand("SELECT ID, SUBSTRING(TotalBytes, 9, ABS(LEN(TotalBytes) - 8)) AS IDRec, Saat, ScaleDate, ScaleNo, RecieptNo, GoodID, Amount, Price, RowPrice, FinalPrice FROM DalbebexSale WHERE (SUBSTRING(TotalBytes, 1, 8) = N'Cyvelin:') AND (ScaleNo = @ScaleNo) ORDER BY CONVERT(bigint, SUBSTRING(TotalBytes, 9, ABS(LEN(TotalBytes) - 8))) DESC", dConn)
                                sComm2.Parameters.AddWithValue("@ScaleNo", scaleRow("MasterAddress"))
                                dConn.Open()
                                Dim sReader2 As SqlClient.SqlDataReader = sComm2.ExecuteReader()
                                sReader2.Read()
                                If sReader2.HasRows Then Transactions = dllutil.GetTransactions(scaleRow("IpAddress").ToString(), "trans_text.json", sReader2("IDRec") + 1)
                                sReader2.Close()
                            End If

                            sReader.Close()
                        End If
                        dConn.Close()
                        ' Only the "0x06" result leads to reading the file. Any other return skips
                        ' straight to the cache cleanup below.
                        If Transactions = "0x06" Then
                            Commands = ""
                            ' Both are reset for each receipt, so the names built by
                            ' AddSqlParameter restart at @p0 and match only this batch's
                            ' placeholders.
                            CommandParams.Clear()
                            Dim matnFaktor As String = File.ReadAllText(myAssemblyPath + "trans_text.json")
                            Dim MatnFaktorObj As JObject = JObject.Parse(matnFaktor)
                            dConn.Open()
                            ' Only the first entry of txns is read, so at most one receipt is
                            ' stored per scale per pass. lim is the index of that receipt's last
                            ' detail line.
                            Dim lim As Integer = MatnFaktorObj("txns")(0)("dts").Count - 1
                            i = 0
                            While i <= lim
                                ' A wtunit of "12289" keeps wgtqty as it is. Any other unit
                                ' divides it by 1000, so a wgtqty of 2500 is stored as an Amount
                                ' of 2.5.
                                If MatnFaktorObj("txns")(0)("dts")(i)("wtunit").ToString = "12289" Then
                                    t = 1
                                Else
                                    t = 1000
                                End If
                                ' Each detail line is matched to an item by comparing its idplu
                                ' with DalbebexItem.PLUDesc. Read moves to the first match if
                                ' there is one.
                                Dim itemComm As New SqlClient.SqlCommand("SELECT * FROM DalbebexItem WHERE (PLUDesc = @PLUDesc)", dConn)
                                itemComm.Parameters.AddWithValue("@PLUDesc", MatnFaktorObj("txns")(0)("dts")(i)("idplu").ToString())
                                Dim itemReader As SqlClient.SqlDataReader = itemComm.ExecuteReader()
                                itemReader.Read()
                                ' txndt is sliced by position: year at characters 1-4, month at
                                ' 6-7, day at 9-10, and the time at 12-16. The date is passed
                                ' through ShamsiDate and the time is appended after a space.
                                SaleDate = MatnFaktorObj("txns")(0)("txndt").ToString()
                                SaleDate = ShamsiDate(Mid(SaleDate, 1, 4), Mid(SaleDate, 6, 2), Mid(SaleDate, 9, 2)) + " " + Mid(SaleDate, 12, 5)
                                ' The slicing treats the first eight characters as year, month and
                                ' day digits, so a value shaped YYYYMMDD HH:MM becomes YYYY/MM/DD
                                ' HH:MM.
                                SaleDate = Mid(SaleDate, 1, 4) + "/" + Mid(SaleDate, 5, 2) + "/" + Mid(SaleDate, 7, 2) + Mid(SaleDate, 9)
                                ' Every line of the receipt gets the same id, so all its rows
                                ' share one TotalBytes value and the next pass resumes past the
                                ' whole receipt.
                                RecID = MatnFaktorObj("txns")(0)("id").ToString()
                                ' With RlsType 0, pamt, slamt and slprc are multiplied by 10
                                ' before storing, so a slprc of 12000 becomes 120000. In the other
                                ' mode they are stored as received. The weight is divided by t in
                                ' both modes.
                                If RlsType = 0 Then
                                    ' A matched item fills GoodID and the item's descriptive
                                    ' columns. An unmatched line is still stored, with GoodID 0
                                    ' and those columns left out of its INSERT.
                                    If itemReader.HasRows Then
                                        GoodID = itemReader("ID").ToString()
                                        PluDesc = itemReader("PLUDesc").ToString()
                                        Code = itemReader("Code").ToString()
                                        ItemCode = itemReader("ItemCode").ToString()
                                        ' Values are added as numbered parameters, and only their
                                        ' placeholders are concatenated into the batch text.
                                        ' FinalPrice comes from the receipt-level pays(0).pamt and
                                        ' is repeated on every line.
                                        Commands = Commands + " INSERT INTO DalbebexSale (TotalBytes, ScaleNo, RecieptNo, FinalPrice, GoodID, PluDesc, Code, ItemCode, Amount, RowPrice, Price, ScaleDate) VALUES (N'Cyvelin:' + " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, scaleRow("MasterAddress")) + ", " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("pays")(0)("pamt").ToString() * 10) + ", " + AddSqlParameter(CommandParams, GoodID) + ", " + AddSqlParameter(CommandParams, PluDesc) + ", " + AddSqlParameter(CommandParams, Code) + ", " + AddSqlParameter(CommandParams, ItemCode) + ", " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("wgtqty").ToString()) / t) + ", " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("slamt").ToString()) * 10) + ", " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("slprc").ToString()) * 10) + ", " + AddSqlParameter(CommandParams, SaleDate) + ") "
                                    Else
                                        Commands = Commands + " INSERT INTO DalbebexSale (TotalBytes, ScaleNo, RecieptNo, FinalPrice, GoodID, Amount, RowPrice, Price, ScaleDate) VALUES (N'Cyvelin:' + " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, scaleRow("MasterAddress")) + ", " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("pays")(0)("pamt").ToString() * 10) + ", 0, " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("wgtqty").ToString()) / t) + ", " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("slamt").ToString()) * 10) + ", " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("slprc").ToString()) * 10) + ", " + AddSqlParameter(CommandParams, SaleDate) + ") "
                                    End If
                                Else
                                    If itemReader.HasRows Then
                                        GoodID = itemReader("ID").ToString()
                                        PluDesc = itemReader("PLUDesc").ToString()
                                        Code = itemReader("Code").ToString()
                                        ItemCode = itemReader("ItemCode").ToString()
                                        Commands = Commands + " INSERT INTO DalbebexSale (TotalBytes, ScaleNo, RecieptNo, FinalPrice, GoodID, PluDesc, Code, ItemCode, Amount, RowPrice, Price, ScaleDate) VALUES (N'Cyvelin:' + " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, scaleRow("MasterAddress")) + ", " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("pays")(0)("pamt").ToString()) + ", " + AddSqlParameter(CommandParams, GoodID) + ", " + AddSqlParameter(CommandParams, PluDesc) + ", " + AddSqlParameter(CommandParams, Code) + ", " + AddSqlParameter(CommandParams, ItemCode) + ", " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("wgtqty").ToString()) / t) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("dts")(i)("slamt").ToString()) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("dts")(i)("slprc").ToString()) + ", " + AddSqlParameter(CommandParams, SaleDate) + ") "
                                    Else
                                        Commands = Commands + " INSERT INTO DalbebexSale (TotalBytes, ScaleNo, RecieptNo, FinalPrice, GoodID, Amount, RowPrice, Price, ScaleDate) VALUES (N'Cyvelin:' + " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, scaleRow("MasterAddress")) + ", " + AddSqlParameter(CommandParams, RecID) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("pays")(0)("pamt").ToString()) + ", 0, " + AddSqlParameter(CommandParams, CDbl(MatnFaktorObj("txns")(0)("dts")(i)("wgtqty").ToString()) / t) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("dts")(i)("slamt").ToString()) + ", " + AddSqlParameter(CommandParams, MatnFaktorObj("txns")(0)("dts")(i)("slprc").ToString()) + ", " + AddSqlParameter(CommandParams, SaleDate) + ") "
                                    End If
                                End If
                                ' Closed before the next ExecuteReader, because a SqlConnection
                                ' allows only one open reader at a time unless multiple active
                                ' result sets are enabled.
                                itemReader.Close()
                                i = i + 1
                            End While
                            dConn.Close()
                            ' An empty Commands means the receipt had no detail lines. Nothing is
                            ' written in that case, but the file is still deleted below.
                            If Commands = "" Then
                            Else
                                ' The log insert is appended to the same batch, and BEGIN ... END
                                ' groups all statements into one ExecuteNonQuery call. The log row
                                ' carries the receipt id, the scale's MasterAddress and ID, and
                                ' log type 2.
                                Commands = "BEGIN " + Commands + " INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (N'. فاکتور شماره ' + " + AddSqlParameter(CommandParams, RecID) + " + N' از ترازوی ' + " + AddSqlParameter(CommandParams, scaleRow("MasterAddress").ToString()) + " + N' دریافت شد', " + AddSqlParameter(CommandParams, scaleRow("ID")) + ", 2) END"
                                Dim Command = New SqlClient.SqlCommand(Commands, dConn)
                                Command.CommandType = CommandType.Text
                                Command.Parameters.AddRange(CommandParams.ToArray())
                                dConn.Open()
                                Command.ExecuteNonQuery()
                                dConn.Close()
                            End If
                            ' The file is removed after use, so a later read finds only a file
                            ' written after this point.
                            My.Computer.FileSystem.DeleteFile(myAssemblyPath + "trans_text.json", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
                        End If
                        ' CacheFile is a shared field, cleared only after a successful delete.
                        ' Failures are swallowed so that a missing or locked file does not stop
                        ' the loop over scales.
                        Try
                            My.Computer.FileSystem.DeleteFile(myAssemblyPath + CacheFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
                            CacheFile = ""
                        Catch ex As Exception

                        End Try

                    Next
                End Using
            End If
        Catch ex As Exception
        End Try
        ' Closing the connection also closes a reader left open by an early exit or an error.
        dConn.Close()

        ATimer2.Enabled = True
    End Sub

    Private Function AddSqlParameter(ByVal Parameters As List(Of SqlClient.SqlParameter), ByVal Value As Object) As String
        Dim Name As String = "@p" + Parameters.Count.ToString()
        Parameters.Add(New SqlClient.SqlParameter(Name, Value))
        Return Name
    End Function

    ''' <summary>
    ''' Every 3 seconds this pings each scale that is not switched off, stores the result in its
    ''' Active column and refreshes the FactSetting heartbeat. A scale that was inactive and now
    ''' answers also gets a log entry.
    ''' </summary>
    Private Sub OnTimer3(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        ATimer3.Enabled = False
        Dim dConn As New SqlClient.SqlConnection(ConStr)
        Try

            Dim IsOnline As Integer = 0
            Using scaleTable As New DataTable
                Using scaleCommand As New SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0)", dConn)
                    Using scaleAdapter As New SqlClient.SqlDataAdapter(scaleCommand)
                        scaleAdapter.Fill(scaleTable)
                    End Using
                End Using
                For Each scaleRow As DataRow In scaleTable.Rows
                    ' In VB, unary minus on a Boolean gives 1 for True and 0 for False, so
                    ' IsOnline is 1 when the scale answers and 0 when it does not.
                    IsOnline = -CBool(My.Computer.Network.Ping(scaleRow("IpAddress").ToString()))
                    ' Active is read from the table filled before this pass writes anything, so
                    ' the log row is written only when a scale goes from inactive to answering.
                    If CBool(scaleRow("Active").ToString()) = False And IsOnline = 1 Then
                        ' Activity stores GETDATE() converted to float as a heartbeat of this
                        ' service. Active is set to minus IsOnline.
                        Dim Command = New SqlClient.SqlCommand("BEGIN UPDATE FactSetting SET [Desc] = N'دریافت فروش HV, هشت رقم', Activity = CONVERT(float, GETDATE()) UPDATE DalbebexScale SET Active = - @IsOnline WHERE (ID = @ID) INSERT INTO DalbebexLog (LogDesc, ScaleID) VALUES (N'.ترازو شماره ' + @MasterAddress + N' آنلاین شد', @ID) END", dConn)
                        Command.CommandType = CommandType.Text
                        Command.Parameters.AddWithValue("@IsOnline", IsOnline)
                        Command.Parameters.AddWithValue("@ID", scaleRow("ID"))
                        Command.Parameters.AddWithValue("@MasterAddress", scaleRow("MasterAddress").ToString())
                        dConn.Open()
                        Command.ExecuteNonQuery()
                    Else
                        ' Every other case, including a scale that stays offline or stops
                        ' answering, updates Active and the heartbeat without writing a log row.
                        Dim Command = New SqlClient.SqlCommand("BEGIN UPDATE FactSetting SET [Desc] = N'دریافت فروش HV, هشت رقم', Activity = CONVERT(float, GETDATE()) UPDATE DalbebexScale SET Active = - @IsOnline WHERE (ID = @ID) END", dConn)
                        Command.CommandType = CommandType.Text
                        Command.Parameters.AddWithValue("@IsOnline", IsOnline)
                        Command.Parameters.AddWithValue("@ID", scaleRow("ID"))
                        dConn.Open()
                        Command.ExecuteNonQuery()

                    End If
                    ' Closing after each scale lets the next row's Open succeed instead of failing
                    ' on a connection that is already open.
                    dConn.Close()
                Next
            End Using
        Catch ex As Exception
            If ATimer3.Enabled = False Then ATimer3.Enabled = True
        End Try
        dConn.Close()
        ' Runs after both normal completion and a caught error, so a failed pass is retried on the
        ' next tick.
        ATimer3.Enabled = True
    End Sub

    ''' <summary>
    ''' Loads configuration and license state, then decides from the scale table which timers to
    ''' start. On Error Resume Next skips any failing statement, so OnStart returns normally even
    ''' when a file or the database cannot be read.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        On Error Resume Next
        Dim A As Assembly = Assembly.GetExecutingAssembly
        ' The path keeps its trailing directory separator. OnTimer2 relies on this when it
        ' appends "trans_text.json" directly.
        myAssemblyPath = A.Location.Substring(0, InStrRev(A.Location, Path.DirectorySeparatorChar))
        driverexe = "dbsapidemo.exe"
        ' The whole content of the file becomes the connection string used by every handler.
        ConStr = My.Computer.FileSystem.ReadAllText(myAssemblyPath + "\Server.ini")
        ' Only the first line of Licenced.bin is read, and only its first 64 characters are
        ' compared below.
        Dim objReader As StreamReader = File.OpenText(myAssemblyPath + "\Licenced.bin")
        Licenced = objReader.ReadLine
        objReader.Close()
        ' The first two characters of the path, such as "C:", select the drive the executable runs
        ' from.
        Dim objLogDisk As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_LogicalDisk WHERE (DeviceID = '" + Mid(myAssemblyPath, 1, 2) + "')")
        Dim objLogDiskColl As ManagementObjectCollection = objLogDisk.Get
        Dim objLogDiskEnum As ManagementObjectCollection.ManagementObjectEnumerator = objLogDiskColl.GetEnumerator
        Dim objManagementObject As ManagementObject
        Dim Serial As String = String.Empty
        ' If several disks matched, the last serial read would win. Where WMI fails there is no
        ' enumerator, and the serial stays empty.
        While objLogDiskEnum IsNot Nothing AndAlso objLogDiskEnum.MoveNext()
            objManagementObject = CType(objLogDiskEnum.Current, ManagementObject)
            Serial = objManagementObject("VolumeSerialNumber").ToString
        End While
        objLogDiskEnum.Dispose()
        ' The volume serial is signed with CHMACSHA256Sign, upper-cased and cut to 64 characters,
        ' then compared with the license line. A license therefore matches only the drive whose
        ' serial produced it.
        Dim HashedData As String = Mid(CHMACSHA256Sign(Serial).ToUpper(), 1, 64)
        If Mid(Licenced, 1, 64) = HashedData Then
            ISLicenced = True
        Else
            ISLicenced = False
        End If
        DataLoad()
        Dim Con As New SqlClient.SqlConnection(ConStr)
        ' ISLicenced.ToString puts True or False into the log text, which is written with ScaleID
        ' 2 and Type 18.
        Dim InsertLog = New SqlClient.SqlCommand("BEGIN INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (N'Has Licened =  " + ISLicenced.ToString + "', 2, 18) END", Con)
        InsertLog.CommandType = CommandType.Text
        Con.Open()
        InsertLog.ExecuteNonQuery()
        Con.Close()

        Con.Open()
        ' Any scale that is not off and is Model 3 starts the 10 s download timer. OnTimer2 also
        ' requires Active = 1, so an inactive Model 3 scale keeps this timer running but is
        ' skipped on each pass.
        Dim CheckModel = New SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3)", Con)
        Dim CheckModelReader As SqlClient.SqlDataReader = CheckModel.ExecuteReader()
        CheckModelReader.Read()
        If CheckModelReader.HasRows Then
            ATimer2.Enabled = True
            ATimer2.Interval = 10000
            AddHandler ATimer2.Elapsed, AddressOf OnTimer2
            ATimer2.Start()
        Else
            ATimer2.Enabled = False
            ATimer2.Stop()
        End If
        CheckModelReader.Close()
        Con.Close()
        Con.Open()
        ' Any scale that is not off starts both ATimer (10 s, OnTimer) and the 3 s ping timer.
        ' With none, both stay stopped, since this choice is made only in OnStart.
        Dim CheckScale = New SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0)", Con)
        Dim CheckOffReader As SqlClient.SqlDataReader = CheckScale.ExecuteReader()
        CheckOffReader.Read()
        If CheckOffReader.HasRows = True Then
            ATimer.Enabled = True
            ATimer.Interval = 10000
            AddHandler ATimer.Elapsed, AddressOf OnTimer
            ATimer.Start()
            ATimer3.Enabled = True
            ATimer3.Interval = 3000
            AddHandler ATimer3.Elapsed, AddressOf OnTimer3
            ATimer3.Start()
        Else
            ATimer.Enabled = False
            ATimer.Stop()
            ATimer3.Enabled = False
            ATimer3.Stop()
        End If
        CheckOffReader.Close()
        Con.Close()
    End Sub

    Protected Overrides Sub OnStop()
        exportContinuous = False
        CloseThreads()
    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' MyBase.Dispose runs in Finally, so the base class is disposed even if disposing the
        ' components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The process hosts a single LanmeVan instance. Run blocks until the service control
        ' manager stops the service.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New LanmeVan}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "LanmeVan"
    End Sub

    ''' <summary>
    ''' A value type holding one scale's connection settings. The constructor copies each argument
    ''' into the field of the same name, and as a Structure it is copied on every assignment.
    ''' </summary>
    Public Structure DalbebexScale
        Public masterAddress As Integer
        Public IpAddress As String
        Public txPort As Integer
        Public rxPort As Integer
        Public model As String
        Public display As String
        Public section As String
        Public group As Integer
        Public logsPath As String

        Public Sub New(ByVal masterAddress As Integer, ByVal ipAddress As String, ByVal txPort As Integer, ByVal rxPort As Integer, ByVal model As String, ByVal display As String, ByVal section As String, ByVal group As Integer, ByVal logsPath As String)
            Me.masterAddress = masterAddress
            Me.IpAddress = ipAddress
            Me.txPort = txPort
            Me.rxPort = rxPort
            Me.model = model
            Me.display = display
            Me.section = section
            Me.group = group
            Me.logsPath = logsPath
        End Sub 'New
    End Structure
    ''' <summary>
    ''' sendCompleted is private and is set only through the constructor, so register is the only
    ''' field visible outside.
    ''' </summary>
    Public Structure DalbebexRegister
        Public register As String
        Private sendCompleted As Integer

        Public Sub New(ByVal _register As String, ByVal _sendCompleted As Integer)
            register = _register
            sendCompleted = _sendCompleted
        End Sub 'New
    End Structure 'DalbebexRegister
    ''' <summary>
    ''' The constructor takes its arguments in the same order as the fields. Its name and name2
    ''' arguments fill ItemName and ItemName2, and every other argument fills the field of the same
    ''' name.
    ''' </summary>
    Public Structure DalbebexItem2
        Public Action As Char
        Public ItemCode As Integer
        Public DirectKey As Integer
        Public Price As Double
        Public ItemName As String
        Public ItemName2 As String
        Public Type As Integer
        Public Section As Integer
        Public LabelFormat As Integer
        Public Ean13Format As Integer
        Public VatType As Integer
        Public OfferPrice As Double
        Public ExpiryDate As String
        Public ExtraDate As String
        Public Tare As Double
        Public EanScanner As String
        Public ProductClass As Integer
        Public ProductDirectNumber As Integer
        Public AlterPrice As Integer
        Public TextG As String
        Public Sub New(ByVal action As Char, ByVal itemCode As Integer, ByVal directKey As Integer, ByVal price As Double, ByVal name As String, ByVal name2 As String, ByVal type As Integer, ByVal section As Integer, ByVal labelFormat As Integer, ByVal ean13Format As Integer, ByVal vatType As Integer, ByVal offerPrice As Double, ByVal expiryDate As String, ByVal extraDate As String, ByVal tare As Double, ByVal eanScanner As String, ByVal productClass As Integer, ByVal productDirectNumber As Integer, ByVal alterPrice As Integer, ByVal textG As String)
            Me.Action = action
            Me.ItemCode = itemCode
            Me.DirectKey = directKey
            Me.Price = price
            Me.ItemName = name
            Me.ItemName2 = name2
            Me.Type = type
            Me.Section = section
            Me.LabelFormat = labelFormat
            Me.Ean13Format = ean13Format
            Me.VatType = vatType
            Me.OfferPrice = offerPrice
            Me.ExpiryDate = expiryDate
            Me.ExtraDate = extraDate
            Me.Tare = tare
            Me.EanScanner = eanScanner
            Me.ProductClass = productClass
            Me.ProductDirectNumber = productDirectNumber
            Me.AlterPrice = alterPrice
            Me.TextG = textG
        End Sub
    End Structure
End Class
