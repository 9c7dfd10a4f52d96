Imports System.Data.SqlClient
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Threading

Imports System.Data.SqlClient.SqlConnection

Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Configuration.Install

Partial Public Class LanmeVan
    Inherits System.ServiceProcess.ServiceBase


    Private Sub OnTimer(ByVal sender As Object,
ByVal e As System.Timers.ElapsedEventArgs)
        ' The timer stays off for the whole tick, so a run longer than the interval cannot start a
        ' second overlapping run. Both exits turn it back on with a 60,000 ms interval.
        ATimer.Enabled = False
        ' Any runtime error jumps to L0, which only re-arms the timer. The rest of the tick is
        ' skipped, and everything still flagged new is tried again a minute later.
        On Error GoTo L0
        ' ItemCount is reused across the tick. It first holds the opening count used by the model
        ' 0/1 logs. The model 2 pass and the resend passes overwrite it with the current scale's
        ' row count, and the model 3 passes with scaledllCount. A block that reads it gets
        ' whatever the block before it left there, unless it sets the value itself.
        Dim ItemCount As Integer = 0
        ' NewItemCount keeps the opening count after the model 2 pass has overwritten ItemCount,
        ' and it alone gates the model 3 block. The opening count tests PluDesc > 0 and a price
        ' under 100,000,000, while the model 3 queries test neither. So a tick whose flagged items
        ' all fail those tests skips the first model 3 pass.
        Dim NewItemCount As Integer = 0
        ' ItemList collects Saba.PluItem objects for one model 2 scale at a time. It is cleared
        ' right after each sendPlusToScale call, so items built for one scale are not sent again
        ' to the next.
        Dim ItemList As New List(Of Saba.PluItem)
        ' Example: two active model 0/1 scales, where the first replies OK and the second does
        ' not, plus one model 2 scale with items. SendCount becomes 2 + 1 = 3 and SendOK becomes 1
        ' + 1 = 2, so the flags stay set for the next tick. With no active scale of any model, the
        ' two counters end equal and the flags are cleared.
        Dim SendOK As Long = 0
        Dim SendCount As Long = 0
        ' SendPO holds the text returned by dllutil.SendPlus for the current model 3 scale. A
        ' reply of "0x06" is rewritten to "OK" before it is compared and stored.
        Dim SendPO As String = String.Empty
        ' Both connections use the same string. ConItem serves the reads and the flag reset, and
        ' ConScale serves the queue inserts and the result updates. Each is opened just before a
        ' command and closed right after. Closing a connection also ends any reader left open on
        ' it, which is what lets the same connection run the next command.
        Dim ConItem As New SqlConnection(ConStr)
        Dim ConScale As New SqlConnection(ConStr)
        ' ScaleStr carries the SQL text of a model 3 read. The text is only built here;
        ' dllutil.extractFromDB runs it against ConStr.
        Dim ScaleStr As String = String.Empty
        ' ItemStr is reused for most SQL texts in the model 0/1 and model 2 paths. An adapter
        ' copies the text when it is created, so each adapter must be built right after its own
        ' text is assigned and before ItemStr changes again.
        Dim ItemStr As String = String.Empty

        ' Without a licence nothing is read or sent, but the timer is still re-armed.
        If ISLicenced Then

            Using TbUnSendItem As New DataTable
                ' This counts the items eligible for models 0 and 1: positive PluDesc, flagged
                ' new, price under 100,000,000. COUNT(*) always returns one row, so the loop runs
                ' once. The count goes into the model 0/1 log lines and gates whether they are
                ' written at all. NewItemCount keeps it to gate the model 3 block.
                Using CmdUnSendItem As New SqlCommand("SELECT COUNT(*) AS ID FROM (SELECT TOP 100 PERCENT * FROM DalbebexItem WHERE (PluDesc > 0) AND (NewArrival = 1) AND (Price < 100000000)) AS Query", ConItem)
                    Using AdpUnSendItem As New SqlDataAdapter(CmdUnSendItem)
                        ' SqlDataAdapter.Fill opens a closed connection itself and closes it again
                        ' when done. ConItem is therefore still closed after this block, and the
                        ' explicit Open below does not meet an already open connection.
                        AdpUnSendItem.Fill(TbUnSendItem)
                    End Using
                End Using
                For Each RowUnSendItem As DataRow In TbUnSendItem.Rows
                    ' The count arrives through ToString and CLng. Both counters receive the same
                    ' value here, and after this point only ItemCount is overwritten.
                    ItemCount = CLng(RowUnSendItem("ID").ToString)
                    NewItemCount = ItemCount
                Next
            End Using




            ' Model < 2 covers models 0 and 1, which share the RegistersSend path. The reader is
            ' opened only to test HasRows, and ConItem is closed straight after so the same
            ' connection can run the next command.
            ConItem.Open()
            ' This first test takes model 0/1 scales that are not off, whether active or not. The
            ' block below therefore runs when only inactive scales exist, and it still queues
            ' items for them.
            Dim CmdScale2 As New SqlCommand("SELECT MasterAddress, IpAddress, ReceptionPortRx, Model, ScaleGroup FROM DalbebexScale WHERE ([Off] = 0) AND (Model < 2)", ConItem)
            Dim RdrScale2 As SqlDataReader = CmdScale2.ExecuteReader
            RdrScale2.Read()
            ' HasRows is true when the query returned at least one row. No column of this reader
            ' is used; it only decides whether the block runs.
            If RdrScale2.HasRows() Then
                ' Closing and reopening ConItem ends RdrScale2, so CmdItem can open its own reader
                ' on the same connection.
                ConItem.Close()
                ConItem.Open()
                ' BarCode is Code left-padded with zeros to 13 characters, or cut to its first 13;
                ' "12345" becomes "0000000012345". This query only tests that at least one new
                ' item exists; the per-scale queries below fetch the rows.
                Dim CmdItem As New SqlCommand("SELECT * FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.Section, DalbebexItem.NewArrival, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem LEFT OUTER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 100000000)) AS Query", ConItem)
                ' This gate uses the 100,000,000 price ceiling whatever RlsType is. With RlsType
                ' False, a tick whose flagged items all cost 100,000,000 or more skips the whole
                ' model 0/1 block, including the section send. The per-scale queries for that
                ' setting would accept prices up to 1,000,000,000.
                Dim RdrItem As SqlDataReader = CmdItem.ExecuteReader
                RdrItem.Read()
                ' When no item passes the gate, the queuing for inactive model 0/1 scales is
                ' skipped on this tick as well, not only the sends.
                If RdrItem.HasRows() Then
                    ' ConItem is closed here so each Fill below can open and close it on its own.
                    ConItem.Close()


                    ' TbScale1 is filled once and used both for SendCount and for the send loop,
                    ' so the count and the number of send attempts agree.
                    Using TbScale1 As New DataTable
                        ' Only active scales are sent to in this pass. Inactive ones are handled
                        ' by the queue inserts just below.
                        Using CmdScale1 As New SqlCommand("SELECT ID, MasterAddress, IpAddress, ReceptionPortRx, Model, ScaleGroup FROM DalbebexScale WHERE ([Off] = 0) AND (Model < 2) AND (Active = 1)", ConItem)
                            Using AdpScale1 As New SqlDataAdapter(CmdScale1)
                                AdpScale1.Fill(TbScale1)
                            End Using
                        End Using
                        ' SendCount starts as the number of active model 0/1 scales. Each scale
                        ' whose reply is exactly "OK" adds one to SendOK.
                        SendCount = TbScale1.Rows.Count
                        ' ConScale is opened explicitly for this test, because ExecuteReader,
                        ' unlike Fill, needs an open connection.
                        Dim CmdUnSScale1 As New SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model < 2) AND (Active = 0)", ConScale)
                        ConScale.Open()
                        Dim RdrUnSScale1 As SqlDataReader = CmdUnSScale1.ExecuteReader
                        RdrUnSScale1.Read()
                        If RdrUnSScale1.HasRows() Then
                            ' ConScale is closed so that the adapter and the Open calls inside the
                            ' loop find it closed. Calling Open on an already open SqlConnection
                            ' throws.
                            ConScale.Close()
                            Using TbUnSScale1 As New DataTable
                                ' The inactive scales are read again into a table. The loop can
                                ' then reopen ConScale for each insert without a reader holding
                                ' the connection.
                                Using CmdUnSScale1b As New Data.SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model < 2) AND (Active = 0)", ConScale)
                                    Using AdpUnSScale1b As New Data.SqlClient.SqlDataAdapter(CmdUnSScale1b)
                                        AdpUnSScale1b.Fill(TbUnSScale1)
                                    End Using
                                End Using
                                ' Queue rows are keyed by each inactive scale's own ID. Two
                                ' inactive scales in the same group therefore produce two separate
                                ' sets of rows, and each is marked done only by its own resend.
                                For Each RowUnSScale1 As DataRow In TbUnSScale1.Rows
                                    If AllItemS = False Then
                                        ' Inactive model 0/1 scales get the new items queued in
                                        ' UnSendItem with Model 0, model 1 scales included, so the
                                        ' Model 0 resend pass finds them once the scale is Active.
                                        ' AllItemS False queues only items linked to the scale's
                                        ' own group; True queues every new item. Rows are added on
                                        ' every tick that still sees the item flagged, with no
                                        ' check for rows already queued.
                                        Dim CmdUnSendItem As New Data.SqlClient.SqlCommand("INSERT INTO UnSendItem (GoodID, ScaleID, Model, [Off]) SELECT DalbebexItem.ID, @ScaleID, 0, 0 FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)", ConScale)
                                        CmdUnSendItem.CommandType = CommandType.Text
                                        ' ScaleID and ScaleGroup are passed as parameters here, so
                                        ' the group value needs no quoting. The send queries
                                        ' further down paste the group into the SQL text instead.
                                        CmdUnSendItem.Parameters.AddWithValue("@ScaleID", RowUnSScale1("ID"))
                                        CmdUnSendItem.Parameters.AddWithValue("@ScaleGroup", RowUnSScale1("ScaleGroup"))
                                        ConScale.Open()
                                        ' Each insert has its own open and close. If one fails,
                                        ' the tick jumps to L0, the remaining inactive scales are
                                        ' not queued on this tick, and the flags stay set because
                                        ' the reset is skipped.
                                        CmdUnSendItem.ExecuteNonQuery()
                                        ConScale.Close()

                                    Else
                                        ' With AllItemS True the queue takes every flagged item,
                                        ' with no PluDesc, price or group test. The model 0 resend
                                        ' query later leaves out items with PluDesc 0 or a price
                                        ' at its ceiling, while the update after an OK reply marks
                                        ' all of the scale's Model 0 rows done.
                                        Dim CmdItemScale As New Data.SqlClient.SqlCommand("INSERT INTO UnSendItem (GoodID, ScaleID, Model, [Off]) SELECT ID, @ScaleID, 0, 0 FROM DalbebexItem WHERE (NewArrival = 1)", ConScale)
                                        CmdItemScale.CommandType = CommandType.Text
                                        CmdItemScale.Parameters.AddWithValue("@ScaleID", RowUnSScale1("ID"))
                                        ConScale.Open()
                                        CmdItemScale.ExecuteNonQuery()
                                        ConScale.Close()

                                    End If
                                Next
                            End Using
                        Else
                            ' When there is no inactive model 0/1 scale, ConScale is closed here,
                            ' so the result updates inside the loop can open it.
                            ConScale.Close()
                        End If
                        ' Each active model 0/1 scale gets an item send and a text send of its
                        ' own. The scale list is rebuilt for each row, so two active scales that
                        ' share MasterAddress and group are each sent the batch again in the
                        ' other's turn.
                        For Each RowScale1 As DataRow In TbScale1.Rows
                            ' With AllItemS False, the INNER JOIN sends items linked to any group,
                            ' not only this scale's. With AllItemS True, the LEFT OUTER JOIN also
                            ' sends items with no link, using DirectKey 0.
                            If AllItemS = False Then
                                ' RlsType False divides the stored price by 10 under a
                                ' 1,000,000,000 ceiling, so a stored 12,340 goes out as 1,234. The
                                ' group value is pasted into both the CASE and the GROUP BY, so
                                ' the two expressions stay identical.
                                If RlsType = False Then
                                    ' DirectKey is Function + 1 when the link belongs to this
                                    ' scale's group, and 0 for links to other groups or no link;
                                    ' Function 4 in this group gives key 5. WHERE DirectKey < 999
                                    ' drops items whose Function is 998 or more. The GROUP BY
                                    ' merges an item's other-group links into one row with key 0.
                                    ' ScaleGroup is pasted into the SQL text, so it must be
                                    ' numeric, or the query fails and the tick jumps to L0.
                                    ItemStr = "SELECT * FROM (SELECT Code, BarCode, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END AS DirectKey, Price, Name, ExpireDate, Type, NewArrival, MAX(Cat) AS Cat, Section, TARE FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price / 10 AS Price, DalbebexItem.Section, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.NewArrival, DalbebexItem.ExpireDate, DalbebexItem.TARE, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 1000000000)) Query GROUP BY Code, BarCode, Price, Name, Type, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END, NewArrival, Section, ExpireDate, TARE) Q2 WHERE (DirectKey < 999)"
                                Else
                                    ' RlsType True sends the stored price unchanged and drops
                                    ' items at 100,000,000 or more, so 12,340 goes out as 12,340.
                                    ItemStr = "SELECT * FROM (SELECT Code, BarCode, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END AS DirectKey, Price, Name, ExpireDate, Type, NewArrival, MAX(Cat) AS Cat, Section, TARE FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price, DalbebexItem.Section, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.NewArrival, DalbebexItem.ExpireDate, DalbebexItem.TARE, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 100000000)) Query GROUP BY Code, BarCode, Price, Name, Type, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END, NewArrival, Section, ExpireDate, TARE) Q2 WHERE (DirectKey < 999)"
                                End If
                            Else
                                ' The AllItemS True texts differ from the False ones only in the
                                ' LEFT OUTER JOIN. The two price rules are the same as above.
                                If RlsType = False Then
                                    ItemStr = "SELECT * FROM (SELECT Code, BarCode, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END AS DirectKey, Price, Name, ExpireDate, Type, NewArrival, MAX(Cat) AS Cat, Section, TARE FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price / 10 AS Price, DalbebexItem.Section, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.NewArrival, DalbebexItem.ExpireDate, DalbebexItem.TARE, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem LEFT OUTER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 1000000000)) Query GROUP BY Code, BarCode, Price, Name, Type, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END, NewArrival, Section, ExpireDate, TARE) Q2 WHERE (DirectKey < 999)"
                                Else
                                    ItemStr = "SELECT * FROM (SELECT Code, BarCode, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END AS DirectKey, Price, Name, ExpireDate, Type, NewArrival, MAX(Cat) AS Cat, Section, TARE FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price, DalbebexItem.Section, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.NewArrival, DalbebexItem.ExpireDate, DalbebexItem.TARE, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem LEFT OUTER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 100000000)) Query GROUP BY Code, BarCode, Price, Name, Type, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END, NewArrival, Section, ExpireDate, TARE) Q2 WHERE (DirectKey < 999)"
                                End If

                            End If
                            ' The adapter takes a copy of ItemStr as its select text when it is
                            ' created. Reusing ItemStr below for the scale query does not change
                            ' what DaItems runs.
                            Dim DaItems As New SqlDataAdapter(ItemStr, ConItem)
                            ' Fill appends to an existing table, so Items and Scales are cleared
                            ' before every fill. Without this, the previous scale's rows would be
                            ' sent again.
                            ds.Tables("Items").Clear()
                            ' This fill runs before GetRegisters, which takes no argument, and
                            ' before the text fill below, which clears Items again.
                            DaItems.Fill(ds, "Items")

                            ' Every model 0/1 scale that is not off and shares this scale's
                            ' MasterAddress and group joins the same send, with Model forced to 0.
                            ItemStr = "SELECT MasterAddress, IpAddress, ReceptionPortRx, 0 AS Model FROM DalbebexScale WHERE (MasterAddress = @MasterAddress) AND (ScaleGroup = @ScaleGroup) AND ([Off] = 0) AND (DalbebexScale.Model < 2)"
                            Dim DaScales As New SqlDataAdapter(ItemStr, ConItem)
                            ' MasterAddress and ScaleGroup go in as parameters here, while the
                            ' item queries above paste ScaleGroup into the text.
                            DaScales.SelectCommand.Parameters.AddWithValue("@MasterAddress", RowScale1("MasterAddress"))
                            DaScales.SelectCommand.Parameters.AddWithValue("@ScaleGroup", RowScale1("ScaleGroup"))
                            ds.Tables("Scales").Clear()
                            ' Scales is cleared and refilled for each active scale, and the
                            ' section block refills it again. It holds only the list for the send
                            ' that follows it.
                            DaScales.Fill(ds, "Scales")

                            Dim rgs(ds.Tables("Items").Rows.Count - 1) As DalbebexRegister
                            Dim scales(ds.Tables("Scales").Rows.Count - 1) As DalbebexScale
                            Dim CheckArg As String = String.Empty
                            ' GetScales builds the DalbebexScale array from the Scales rows.
                            ' StartExport uses the same helper for the export scales.
                            scales = GetScales(ds.Tables("Scales"))
                            ' GetRegisters is called only after both the Items fill and the Scales
                            ' fill, with no argument passed.
                            rgs = GetRegisters()
                            ' RegistersSend returns a pointer to an ANSI text reply, which is read
                            ' with PtrToStringAnsi.
                            Dim ItemReply As IntPtr = RegistersSend(scales, scales.Length, rgs, rgs.Length, 0, 0)
                            ' A null pointer gives Nothing here. VB's = treats Nothing as an empty
                            ' string, so a null reply fails the "OK" tests below like any other
                            ' non-OK reply.
                            CheckArg = Marshal.PtrToStringAnsi(ItemReply)
                            '----------------------------------------------------------Send PO ----------------------------------------------------------------------
                            '-----------------------------------------------------------------------------------------------------------------------
                            ItemStr = "SELECT TOP 100 PERCENT PluDesc AS Code, Txt01, Txt02, Txt03, Txt04, Txt05, Txt06, Txt07, Txt08, Txt09, Txt10 FROM (SELECT * FROM DalbebexItem WHERE (PluDesc > 0) AND (NewArrival = 1)) AS Query WHERE (Txt01 <> N'') OR (Txt02 <> N'') OR (Txt03 <> N'') OR (Txt04 <> N'') OR (Txt05 <> N'') OR (Txt06 <> N'') OR (Txt07 <> N'') OR (Txt08 <> N'') OR (Txt09 <> N'') OR (Txt10 <> N'')"
                            ' Texts are taken from every flagged item that has at least one
                            ' non-empty Txt field, regardless of scale group.
                            Dim DaItems2 As New SqlDataAdapter(ItemStr, ConItem)
                            ' Items is cleared again and now holds text rows. rgs already holds
                            ' the result of GetRegisters, so the item rows are no longer needed
                            ' for this scale.
                            ds.Tables("Items").Clear()
                            DaItems2.Fill(ds, "Items")

                            ' The text query does not depend on the scale. The same text rows are
                            ' read and sent once for each active model 0/1 scale.
                            Dim rgs2(ds.Tables("Items").Rows.Count * 3 - 1) As DalbebexRegister

                            ' GetTextRegisters is called after the text fill, and the text send
                            ' goes to the same scales array as the item send.
                            rgs2 = GetTextRegisters()
                            Dim TextReply As IntPtr = RegistersSend(scales, scales.Length, rgs2, rgs2.Length, 0, 0)
                            ' After an OK item send, the text send's reply decides the logged
                            ' result and whether SendOK counts this scale; a failed item send keeps
                            ' its own reply.
                            If CheckArg = "OK" Then CheckArg = Marshal.PtrToStringAnsi(TextReply)
                            If ItemCount > 0 Then
                                ' Mid keeps at most 100 characters, so only a reply of exactly
                                ' "OK" counts as success. The same cut text goes to SendResult,
                                ' and If(...,"") stores an empty string in place of Nothing.
                                If Mid(CheckArg, 1, 100) = "OK" Then
                                    ' The UPDATE matches on MasterAddress, so every scale row
                                    ' sharing that address gets the result, while the log row
                                    ' names only this scale's ID. The logged count is the opening
                                    ' count, not this scale's rows.
                                    Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (MasterAddress = @MasterAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                    CmdScaleR.CommandType = CommandType.Text
                                    CmdScaleR.Parameters.AddWithValue("@SendResult", If(Mid(CheckArg, 1, 100), ""))
                                    CmdScaleR.Parameters.AddWithValue("@MasterAddress", RowScale1("MasterAddress").ToString)
                                    ' The log text combines the opening ItemCount with the
                                    ' MasterAddress string. @ScaleID ties the log row to this
                                    ' scale's ID even though the update reaches every row with
                                    ' that address.
                                    CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " کالا به ترازوی " & RowScale1("MasterAddress").ToString & " ارسال شد")
                                    CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale1("ID"))
                                    ' ConScale is opened inside each branch and closed once after
                                    ' the If. An error in between leaves it open until L0 closes
                                    ' it.
                                    ConScale.Open()
                                    CmdScaleR.ExecuteNonQuery()
                                Else
                                    ' The failure branch runs the same update and insert with the
                                    ' failure text. SendPopUp is set to 1 on success and on
                                    ' failure alike.
                                    Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (MasterAddress = @MasterAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                    CmdScaleR.CommandType = CommandType.Text
                                    CmdScaleR.Parameters.AddWithValue("@SendResult", If(Mid(CheckArg, 1, 100), ""))
                                    CmdScaleR.Parameters.AddWithValue("@MasterAddress", RowScale1("MasterAddress").ToString)
                                    CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " خطا: کالا به ترازوی " & RowScale1("MasterAddress").ToString & " ارسال نشد")
                                    CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale1("ID"))
                                    ConScale.Open()
                                    CmdScaleR.ExecuteNonQuery()
                                End If
                                ' This single close covers both branches. When ItemCount is 0 it
                                ' is skipped, and ConScale was never opened in that case.
                                ConScale.Close()
                            End If
                            ' This counter is kept apart from the logging above and runs even when
                            ' ItemCount is 0.
                            If CheckArg = "OK" Then
                                SendOK += 1
                            End If
                        Next

                        ' ConScale is opened for the section test because ExecuteReader needs an
                        ' open connection.
                        ConScale.Open()
                        ' Sections from DalbebexSection go only to model 1 scales, all in one send
                        ' after the per-scale item loop.
                        Dim CmdScale5 As New SqlCommand("SELECT MasterAddress, IpAddress, ReceptionPortRx, 0 AS Model FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 1)", ConScale)
                        Dim RdrScale5 As SqlDataReader = CmdScale5.ExecuteReader
                        RdrScale5.Read()
                        ' The section block sits inside the item gate, so sections go out only on
                        ' ticks where at least one item passed that gate.
                        If RdrScale5.HasRows() Then
                            ConScale.Close()
                            ' The whole DalbebexSection table is read with no filter and sent
                            ' again each time this block runs.
                            ItemStr = "SELECT * FROM DalbebexSection"
                            Dim DaItems As New SqlDataAdapter(ItemStr, ConItem)
                            ds.Tables("Sections").Clear()
                            DaItems.Fill(ds, "Sections")
                            Dim CheckArg As String = String.Empty
                            ' The section send targets every model 1 scale that is not off,
                            ' whether active or not, with Model forced to 0 as in the item sends.
                            Dim SectionStr As String = "SELECT MasterAddress, IpAddress, ReceptionPortRx, 0 AS Model FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 1)"
                            Dim DaScales As New SqlDataAdapter(SectionStr, ConItem)
                            ' Scales now holds the model 1 list and no longer the last per-scale
                            ' list from the loop above.
                            ds.Tables("Scales").Clear()
                            DaScales.Fill(ds, "Scales")
                            Dim rgs(ds.Tables("Sections").Rows.Count - 1) As DalbebexRegister
                            Dim scales(ds.Tables("Scales").Rows.Count - 1) As DalbebexScale
                            scales = GetScales(ds.Tables("Scales"))
                            ' GetSection is called after the Sections fill, with no argument
                            ' passed.
                            rgs = GetSection()
                            ' The section reply is not compared with anything, and neither counter
                            ' changes here. A failed section send does not keep the items flagged.
                            CheckArg = CInt(RegistersSend(scales, scales.Length, rgs, rgs.Length, 0, 0))


                        Else
                            ConScale.Close()
                        End If
                    End Using
                    ' ConItem is closed on each of the three exits from the model 0/1 block, so
                    ' the model 2 test can open it again.
                    ConItem.Close()
                Else
                    ConItem.Close()
                End If
            Else
                ConItem.Close()
            End If
            '----------------------------------------------Aviz----------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            ConItem.Open()
            ' Model 2 scales get PluItem lists through Saba.Socket, with one call per active
            ' scale.
            Dim CmdScale4 As New SqlCommand("SELECT MasterAddress, IpAddress, ReceptionPortRx, Model, ScaleGroup FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 2)", ConItem)
            Dim RdrScale4 As SqlDataReader = CmdScale4.ExecuteReader
            RdrScale4.Read()
            ' Unlike models 0 and 1, the model 2 block has no item gate and runs on every licensed
            ' tick with a model 2 scale. The per-scale row counts decide whether anything is sent.
            If RdrScale4.HasRows() Then
                ConItem.Close()
                Using TbScale2 As New DataTable
                    ' Only active model 2 scales are sent to. Inactive ones are queued just below
                    ' with Model 2.
                    Using CmdScale3 As New SqlCommand("SELECT ID, MasterAddress, IpAddress, ReceptionPortRx, Model, ScaleGroup FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 2) AND (Active = 1)", ConItem)
                        Using AdpScale3 As New SqlDataAdapter(CmdScale3)
                            AdpScale3.Fill(TbScale2)
                        End Using
                    End Using
                    ConScale.Open()
                    Dim CmdUnSScale1 As New SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 2) AND (Active = 0)", ConScale)
                    Dim RdrUnSScale1 As SqlDataReader = CmdUnSScale1.ExecuteReader
                    RdrUnSScale1.Read()
                    If RdrUnSScale1.HasRows() Then
                        ConScale.Close()
                        Using TbUnSScale1 As New DataTable
                            Using CmdUnSScale1b As New Data.SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 2) AND (Active = 0)", ConScale)
                                Using AdpUnSScale1b As New Data.SqlClient.SqlDataAdapter(CmdUnSScale1b)
                                    AdpUnSScale1b.Fill(TbUnSScale1)
                                End Using
                            End Using
                            ' Model 2 queuing runs even when no item is flagged. In that case each
                            ' INSERT ... SELECT simply adds no rows.
                            For Each RowUnSScale1 As DataRow In TbUnSScale1.Rows
                                If AllItemS = False Then
                                    ' Queue rows carry Model 2, so only the model 2 resend pass
                                    ' marks them done.
                                    Dim CmdUnSendItem As New Data.SqlClient.SqlCommand("INSERT INTO UnSendItem (GoodID, ScaleID, Model, [Off]) SELECT DalbebexItem.ID, @ScaleID, 2, 0 FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)", ConScale)
                                    CmdUnSendItem.CommandType = CommandType.Text
                                    CmdUnSendItem.Parameters.AddWithValue("@ScaleID", RowUnSScale1("ID"))
                                    CmdUnSendItem.Parameters.AddWithValue("@ScaleGroup", RowUnSScale1("ScaleGroup"))
                                    ConScale.Open()
                                    CmdUnSendItem.ExecuteNonQuery()
                                    ConScale.Close()
                                Else
                                    ' With AllItemS True, every flagged item is queued for the
                                    ' scale, with no group or price test.
                                    Dim CmdItemScale As New Data.SqlClient.SqlCommand("INSERT INTO UnSendItem (GoodID, ScaleID, Model, [Off]) SELECT ID, @ScaleID, 2, 0 FROM DalbebexItem WHERE (NewArrival = 1)", ConScale)
                                    CmdItemScale.CommandType = CommandType.Text
                                    CmdItemScale.Parameters.AddWithValue("@ScaleID", RowUnSScale1("ID"))
                                    ConScale.Open()
                                    CmdItemScale.ExecuteNonQuery()
                                    ConScale.Close()
                                End If
                            Next
                        End Using
                    Else
                        ConScale.Close()
                    End If
                    ' Each active model 2 scale gets its own query, its own item list and its own
                    ' socket send, addressed by its IpAddress.
                    For Each RowScale2 As DataRow In TbScale2.Rows
                        If AllItemS = False Then
                            If RlsType = False Then
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(DalbebexItem.ItemCode)) + DalbebexItem.ItemCode AS ItemCode, DalbebexItem.[Desc] AS Name, DalbebexItem.Price / 10 AS Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, DalbebexItem.Section, DalbebexItem.F1F2, DalbebexItem.LFMT, DalbebexItem.BCDF, DalbebexItem.UBCD, DalbebexItem.VATNO, DalbebexItem.TARE, DalbebexItem.ExpireDate, DalbebexItem.Txt07, DalbebexItem.Txt08, DalbebexItem.Txt09, ABS(DalbebexItem.SaleDay) AS SaleDay, ABS(DalbebexItem.SaleTime) AS SaleTime, ABS(DalbebexItem.PackDay) AS PackDay, ABS(DalbebexItem.PackTime) AS PackTime, DalbebexItem.NewArrival FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 100000000) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)) AS Query"
                            Else
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(DalbebexItem.ItemCode)) + DalbebexItem.ItemCode AS ItemCode, DalbebexItem.[Desc] AS Name, DalbebexItem.Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, DalbebexItem.Section, DalbebexItem.F1F2, DalbebexItem.LFMT, DalbebexItem.BCDF, DalbebexItem.UBCD, DalbebexItem.VATNO, DalbebexItem.TARE, DalbebexItem.ExpireDate, DalbebexItem.Txt07, DalbebexItem.Txt08, DalbebexItem.Txt09, ABS(DalbebexItem.SaleDay) AS SaleDay, ABS(DalbebexItem.SaleTime) AS SaleTime, ABS(DalbebexItem.PackDay) AS PackDay, ABS(DalbebexItem.PackTime) AS PackTime, DalbebexItem.NewArrival FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 10000000) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)) AS Query"
                            End If
                        Else
                            If RlsType = False Then
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(ItemCode)) + ItemCode AS ItemCode, [Desc] AS Name, Price / 10 AS Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, TARE, ExpireDate, Txt07, Txt08, Txt09, ABS(SaleDay) AS SaleDay, ABS(SaleTime) AS SaleTime, ABS(PackDay) AS PackDay, ABS(PackTime) AS PackTime, NewArrival FROM DalbebexItem WHERE (NewArrival = 1) AND (Price < 100000000)) AS Query"
                            Else
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(ItemCode)) + ItemCode AS ItemCode, [Desc] AS Name, Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, TARE, ExpireDate, Txt07, Txt08, Txt09, ABS(SaleDay) AS SaleDay, ABS(SaleTime) AS SaleTime, ABS(PackDay) AS PackDay, ABS(PackTime) AS PackTime, NewArrival FROM DalbebexItem WHERE (NewArrival = 1) AND (Price < 10000000)) AS Query"
                            End If
                        End If
                        ' This choice sets the query that actually runs for the scale. With
                        ' RlsType False the price is sent as Price / 10 under a ceiling of
                        ' 1,000,000,000. With RlsType True it is sent unchanged below 100,000,000.
                        ' Either way the scale receives less than 100,000,000; a stored
                        ' 999,999,990 goes out as 99,999,999.
                        If AllItemS = False Then
                            If RlsType = False Then
                                ' ItemCode is left-padded with zeros to 5 characters, so "42"
                                ' becomes "00042". A code longer than 5 gives SUBSTRING a negative
                                ' length, which raises an error and sends the tick to L0.
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(DalbebexItem.ItemCode)) + DalbebexItem.ItemCode AS ItemCode, DalbebexItem.[Desc] AS Name, DalbebexItem.Price / 10 AS Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, DalbebexItem.Section, DalbebexItem.F1F2, DalbebexItem.LFMT, DalbebexItem.BCDF, DalbebexItem.UBCD, DalbebexItem.VATNO, DalbebexItem.TARE, DalbebexItem.ExpireDate, DalbebexItem.Txt07, DalbebexItem.Txt08, DalbebexItem.Txt09, ABS(DalbebexItem.SaleDay) AS SaleDay, ABS(DalbebexItem.SaleTime) AS SaleTime, ABS(DalbebexItem.PackDay) AS PackDay, ABS(DalbebexItem.PackTime) AS PackTime, DalbebexItem.NewArrival FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 1000000000) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)) AS Query"
                            Else
                                ' With RlsType True the stored price is sent as it is, under
                                ' 100,000,000. Unlike the model 0/1 queries, the model 2 queries
                                ' have no PluDesc filter.
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(DalbebexItem.ItemCode)) + DalbebexItem.ItemCode AS ItemCode, DalbebexItem.[Desc] AS Name, DalbebexItem.Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, DalbebexItem.Section, DalbebexItem.F1F2, DalbebexItem.LFMT, DalbebexItem.BCDF, DalbebexItem.UBCD, DalbebexItem.VATNO, DalbebexItem.TARE, DalbebexItem.ExpireDate, DalbebexItem.Txt07, DalbebexItem.Txt08, DalbebexItem.Txt09, ABS(DalbebexItem.SaleDay) AS SaleDay, ABS(DalbebexItem.SaleTime) AS SaleTime, ABS(DalbebexItem.PackDay) AS PackDay, ABS(DalbebexItem.PackTime) AS PackTime, DalbebexItem.NewArrival FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItem.Price < 100000000) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)) AS Query"
                            End If
                        Else
                            ' With AllItemS True the group link is ignored, and every flagged item
                            ' under the price ceiling goes to the scale.
                            If RlsType = False Then
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(ItemCode)) + ItemCode AS ItemCode, [Desc] AS Name, Price / 10 AS Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, TARE, ExpireDate, Txt07, Txt08, Txt09, ABS(SaleDay) AS SaleDay, ABS(SaleTime) AS SaleTime, ABS(PackDay) AS PackDay, ABS(PackTime) AS PackTime, NewArrival FROM DalbebexItem WHERE (NewArrival = 1) AND (Price < 1000000000)) AS Query"
                            Else
                                ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(ItemCode)) + ItemCode AS ItemCode, [Desc] AS Name, Price, CASE WHEN Status = 0 THEN CASE WHEN Units = 0 THEN 124 ELSE 125 END ELSE Status END AS Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, TARE, ExpireDate, Txt07, Txt08, Txt09, ABS(SaleDay) AS SaleDay, ABS(SaleTime) AS SaleTime, ABS(PackDay) AS PackDay, ABS(PackTime) AS PackTime, NewArrival FROM DalbebexItem WHERE (NewArrival = 1) AND (Price < 100000000)) AS Query"
                            End If
                        End If

                        ' The adapter takes whichever text the second AllItemS/RlsType choice
                        ' assigned.
                        Dim DaItems As New SqlDataAdapter(ItemStr, ConItem)
                        ' @ScaleGroup is set for all four texts. The two AllItemS True texts do
                        ' not reference it.
                        DaItems.SelectCommand.Parameters.AddWithValue("@ScaleGroup", RowScale2("ScaleGroup"))
                        ds.Tables("Items").Clear()
                        DaItems.Fill(ds, "Items")
                        ' ItemCount becomes this scale's row count here. The log line below
                        ' therefore names the number of PluItems actually built for this scale.
                        ItemCount = ds.Tables("Items").Rows.Count
                        For Each RowItem As DataRow In ds.Tables("Items").Rows
                            ' A new PluItem is created for each row, so no field carries over from
                            ' the previous item.
                            Dim NewPlus As New Saba.PluItem
                            ' ToString turns a DBNull into an empty string, so a NULL column
                            ' reaches the PluItem as "".
                            NewPlus.PLUNO = RowItem("PluDesc").ToString
                            NewPlus.ITEMCODE = RowItem("ItemCode").ToString
                            NewPlus.BLCNO = RowItem("BLCNO").ToString
                            NewPlus.PLUNAME = WriteInput2(RowItem("Name").ToString)
                            ' STATUS comes from the query's Type column: DalbebexItem.Status when
                            ' nonzero, else 124 for Units 0 and 125 otherwise. A value outside the
                            ' Int16 range makes Convert.ToInt16 throw, and the tick goes to L0.
                            NewPlus.STATUS = Convert.ToInt16(RowItem("Type").ToString)
                            ' SLPRC is already scaled by the query: Price / 10 for RlsType False,
                            ' and the stored price otherwise.
                            NewPlus.SLPRC = RowItem("Price").ToString
                            NewPlus.GRPNO = RowItem("Section").ToString
                            NewPlus.F1F2 = RowItem("F1F2").ToString
                            ' WTUNIT, BCDTYP and TAGNO are set to 0, and QTY, PLUFONT, DSCFONT and
                            ' INGREFONT to 1, for every item, whatever its row holds.
                            NewPlus.WTUNIT = 0
                            NewPlus.BCDTYP = 0
                            NewPlus.LFMT = RowItem("LFMT").ToString
                            NewPlus.VDAY = RowItem("ExpireDate").ToString
                            ' DataRow looks up names without regard to case, so "Tare" finds the
                            ' TARE column and "VatNo" below finds VATNO.
                            NewPlus.TARE = RowItem("Tare").ToString
                            NewPlus.QTY = 1
                            NewPlus.TAGNO = 0
                            NewPlus.PLUFONT = 1
                            NewPlus.DSCFONT = 1
                            ' Txt07, Txt08 and Txt09 become INGRE, NQTY and DSC. They pass through
                            ' the same letter mapping as the name, so their lengths are unchanged.
                            NewPlus.INGRE = WriteInput2(RowItem("Txt07").ToString)
                            NewPlus.NQTY = WriteInput2(RowItem("Txt08").ToString)
                            NewPlus.DSC = WriteInput2(RowItem("Txt09").ToString)
                            NewPlus.INGREFONT = 1
                            NewPlus.TXNO = RowItem("VatNo").ToString
                            ' The day and time values come through ABS in the query, so a stored
                            ' -3 is sent as 3. The Sale columns fill PDAY and PTIM, and the Pack
                            ' columns fill SDAY and STIM.
                            NewPlus.PDAY = RowItem("SaleDay").ToString
                            NewPlus.PTIM = RowItem("SaleTime").ToString
                            NewPlus.SDAY = RowItem("PackDay").ToString
                            NewPlus.STIM = RowItem("PackTime").ToString
                            '------------------------------------------add--------------------------------------------------
                            ItemList.Add(NewPlus)
                            ' Each item adds an 8 ms pause on the timer thread, so 500 items hold
                            ' the tick about 4 s per scale.
                            Threading.Thread.Sleep(8)
                        Next
                        ' An empty result skips the socket call. A scale with no matching items
                        ' gets no connection and is not counted.
                        If ItemCount > 0 Then


                            ' No reply is read from this send. The scale is marked 'OK' and
                            ' counted whenever the call returns, while an exception goes to L0.
                            ' ItemList is cleared afterwards so the next scale starts empty.
                            Saba.Socket.sendPlusToScale(RowScale2("IpAddress").ToString, ItemList)
                            ' The list is cleared after the call returns. If the call throws, the
                            ' tick jumps to L0 before this line, and ItemList is local to the
                            ' tick.
                            ItemList.Clear()
                            ' ItemCount here is this scale's row count, so a scale with no items
                            ' writes no log.
                            If ItemCount > 0 Then
                                ' The update matches on IpAddress, so every scale row with that
                                ' address is marked. SendResult is the fixed text N'OK', not a
                                ' reply from the scale.
                                Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = N'OK', SendPopUp = 1 WHERE (IpAddress = @IpAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                CmdScaleR.CommandType = CommandType.Text
                                CmdScaleR.Parameters.AddWithValue("@IpAddress", RowScale2("IpAddress").ToString)
                                ' The log text uses this scale's row count and MasterAddress, and
                                ' the log row is tied to the scale's ID.
                                CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " کالا به ترازوی " & RowScale2("MasterAddress").ToString & " ارسال شد")
                                CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                                ConScale.Open()
                                CmdScaleR.ExecuteNonQuery()
                                ConScale.Close()
                                ' Both counters count this scale, so a model 0/1 scale that
                                ' failed above still keeps the items flagged.
                                SendOK += 1
                                SendCount += 1
                            End If
                        End If
                    Next
                End Using
                ConItem.Close()
            Else
                ConItem.Close()
            End If
            '--------------------------------------------Avery-----------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            If NewItemCount > 0 Then

                ConItem.Open()
                Dim CmdScale52 As New SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3)", ConItem)
                Dim RdrScale52 As SqlDataReader = CmdScale52.ExecuteReader
                RdrScale52.Read()
                ' The test includes inactive model 3 scales so that they can be queued. Active
                ' ones are sent to in the loop below.
                If RdrScale52.HasRows() Then
                    ConItem.Close()
                    Using TbScale21 As New DataTable
                        ' The active model 3 scales are read into TbScale21 before ATimer2 is
                        ' turned off.
                        Using CmdScale31 As New SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3) AND (Active = 1)", ConItem)
                            Using AdpScale31 As New SqlDataAdapter(CmdScale31)
                                AdpScale31.Fill(TbScale21)
                            End Using
                        End Using
                        ' ATimer2 stays off while model 3 scales are sent to, and is turned back
                        ' on after the loop.
                        ATimer2.Enabled = False
                        ' This code runs after ATimer2 has been turned off. Any error from here on
                        ' goes to L0, which turns ATimer2 back on.
                        ConScale.Open()
                        Dim CmdUnSScale1 As New SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3) AND (Active = 0)", ConScale)
                        Dim RdrUnSScale1 As SqlDataReader = CmdUnSScale1.ExecuteReader
                        RdrUnSScale1.Read()
                        If RdrUnSScale1.HasRows() Then
                            ConScale.Close()
                            Using TbUnSScale1 As New DataTable
                                Using CmdUnSScale1b As New Data.SqlClient.SqlCommand("SELECT * FROM DalbebexScale WHERE ([Off] = 0) AND (Model = 3) AND (Active = 0)", ConScale)
                                    Using AdpUnSScale1b As New Data.SqlClient.SqlDataAdapter(CmdUnSScale1b)
                                        AdpUnSScale1b.Fill(TbUnSScale1)
                                    End Using
                                End Using
                                ' Inactive model 3 scales are queued under the same AllItemS rule
                                ' as models 0 to 2.
                                For Each RowUnSScale1 As DataRow In TbUnSScale1.Rows
                                    If AllItemS = False Then
                                        ' Queue rows carry Model 3 for the model 3 resend pass.
                                        Dim CmdUnSendItem As New Data.SqlClient.SqlCommand("INSERT INTO UnSendItem (GoodID, ScaleID, Model, [Off]) SELECT DalbebexItem.ID, @ScaleID, 3, 0 FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItemScale.ScaleGroup = @ScaleGroup)", ConScale)
                                        CmdUnSendItem.CommandType = CommandType.Text
                                        CmdUnSendItem.Parameters.AddWithValue("@ScaleID", RowUnSScale1("ID"))
                                        CmdUnSendItem.Parameters.AddWithValue("@ScaleGroup", RowUnSScale1("ScaleGroup"))
                                        ConScale.Open()
                                        CmdUnSendItem.ExecuteNonQuery()
                                        ConScale.Close()
                                    Else
                                        Dim CmdItemScale As New Data.SqlClient.SqlCommand("INSERT INTO UnSendItem (GoodID, ScaleID, Model, [Off]) SELECT ID, @ScaleID, 3, 0 FROM DalbebexItem WHERE (NewArrival = 1)", ConScale)
                                        CmdItemScale.CommandType = CommandType.Text
                                        CmdItemScale.Parameters.AddWithValue("@ScaleID", RowUnSScale1("ID"))
                                        ConScale.Open()
                                        CmdItemScale.ExecuteNonQuery()
                                        ConScale.Close()
                                    End If
                                Next
                            End Using
                        Else
                            ConScale.Close()
                        End If
                        ' Each active model 3 scale gets its own extract and send, addressed by
                        ' its IpAddress.
                        For Each RowScale2 As DataRow In TbScale21.Rows
                            If AllItemS = False Then
                                If RlsType = False Then
                                    ' dllutil.extractFromDB reads model 3 items from this SQL
                                    ' text. STATUS is Units + 124, so Units 0 gives 124 and Units
                                    ' 1 gives 125. With RlsType False the price is cut to int
                                    ' after the divide, so 12,345 becomes 1,234. Under SQL
                                    ' Server's default null handling, a NULL in any of Txt05 to
                                    ' Txt10 makes the whole DESCRIP NULL. Unlike models 0 and 1,
                                    ' there is no PluDesc or price filter.
                                    ScaleStr = "SELECT DalbebexItem.PluDesc AS PLUNO, DalbebexItem.ItemCode AS ITEMCODE, DalbebexItem.[Desc] AS PLUNAME, DalbebexItem.Units AS WTUNIT, CONVERT(int, DalbebexItem.Price / 10) AS SLPRC, CAST(DalbebexItem.LFMT AS int) AS LFMT, DalbebexItem.Section AS GRPNO, DalbebexItem.F1F2, DalbebexItem.Units + 124 AS STATUS, DalbebexItem.UBCD AS BCDUFD, CAST(DalbebexItem.BCDF AS int) AS BCDFMT, 0 AS MAXSLPRC, 0 AS BCDXFLAG, CAST(DalbebexItem.TARE AS int) AS TARE, 0 AS PREPK, DalbebexItem.ExpireDate AS VALIDDAY, CAST(ABS(DalbebexItem.SaleDay) AS int) AS SALEDAY, CAST(ABS(DalbebexItem.SaleTime) AS int) AS SALETIME, CAST(ABS(DalbebexItem.PackDay) AS int) AS PACKEDDAY, CAST(ABS(DalbebexItem.PackTime) AS int) AS PACKEDTIME, DalbebexItem.Code AS EAN, DalbebexItem.Txt02 AS BRAND, DalbebexItem.Txt01 AS PRODADD, DalbebexItem.Txt05 + '\\n' + DalbebexItem.Txt06 + '\\n' + DalbebexItem.Txt07 + '\\n' + DalbebexItem.Txt08 + '\\n' + DalbebexItem.Txt09 + '\\n' + DalbebexItem.Txt10 AS DESCRIP, DalbebexItem.Txt03 AS DESCPRE, DalbebexItem.Txt04 AS DESCSUF FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItemScale.ScaleGroup = " + RowScale2("ScaleGroup").ToString + ")"
                                Else
                                    ' With RlsType True the price is only converted to int, so
                                    ' 12,345 goes out as 12,345.
                                    ScaleStr = "SELECT DalbebexItem.PluDesc AS PLUNO, DalbebexItem.ItemCode AS ITEMCODE, DalbebexItem.[Desc] AS PLUNAME, DalbebexItem.Units AS WTUNIT, CONVERT(int, DalbebexItem.Price) AS SLPRC, CAST(DalbebexItem.LFMT AS int) AS LFMT, DalbebexItem.Section AS GRPNO, DalbebexItem.F1F2, DalbebexItem.Units + 124 AS STATUS, DalbebexItem.UBCD AS BCDUFD, CAST(DalbebexItem.BCDF AS int) AS BCDFMT, 0 AS MAXSLPRC, 0 AS BCDXFLAG, CAST(DalbebexItem.TARE AS int) AS TARE, 0 AS PREPK, DalbebexItem.ExpireDate AS VALIDDAY, CAST(ABS(DalbebexItem.SaleDay) AS int) AS SALEDAY, CAST(ABS(DalbebexItem.SaleTime) AS int) AS SALETIME, CAST(ABS(DalbebexItem.PackDay) AS int) AS PACKEDDAY, CAST(ABS(DalbebexItem.PackTime) AS int) AS PACKEDTIME, DalbebexItem.Code AS EAN, DalbebexItem.Txt02 AS BRAND, DalbebexItem.Txt01 AS PRODADD, DalbebexItem.Txt05 + '\\n' + DalbebexItem.Txt06 + '\\n' + DalbebexItem.Txt07 + '\\n' + DalbebexItem.Txt08 + '\\n' + DalbebexItem.Txt09 + '\\n' + DalbebexItem.Txt10 AS DESCRIP, DalbebexItem.Txt03 AS DESCPRE, DalbebexItem.Txt04 AS DESCSUF FROM DalbebexItem INNER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.NewArrival = 1) AND (DalbebexItemScale.ScaleGroup = " + RowScale2("ScaleGroup").ToString + ")"
                                End If
                            Else
                                If RlsType = False Then
                                    ' With AllItemS True, every flagged item is sent regardless of
                                    ' group links.
                                    ScaleStr = "SELECT PluDesc AS PLUNO, ItemCode AS ITEMCODE, [Desc] AS PLUNAME, Units AS WTUNIT, CONVERT(int, Price / 10) AS SLPRC, CAST(LFMT AS int) AS LFMT, Section AS GRPNO, F1F2, Units + 124 AS STATUS, UBCD AS BCDUFD, CAST(BCDF AS int) AS BCDFMT, 0 AS MAXSLPRC, 0 AS BCDXFLAG, CAST(TARE AS int) AS TARE, 0 AS PREPK, ExpireDate AS VALIDDAY, CAST(ABS(SaleDay) AS int) AS SALEDAY, CAST(ABS(SaleTime) AS int) AS SALETIME, CAST(ABS(PackDay) AS int) AS PACKEDDAY, CAST(ABS(PackTime) AS int) AS PACKEDTIME, Code AS EAN, Txt02 AS BRAND, Txt01 AS PRODADD, Txt05 + '\\n' + Txt06 + '\\n' + Txt07 + '\\n' + Txt08 + '\\n' + Txt09 + '\\n' + Txt10 AS DESCRIP, Txt03 AS DESCPRE, Txt04 AS DESCSUF FROM DalbebexItem WHERE (NewArrival = 1)"
                                Else
                                    ' These texts have no group filter. Items with no group link
                                    ' are sent too, under the same two price rules.
                                    ScaleStr = "SELECT PluDesc AS PLUNO, ItemCode AS ITEMCODE, [Desc] AS PLUNAME, Units AS WTUNIT, CONVERT(int, Price) AS SLPRC, CAST(LFMT AS int) AS LFMT, Section AS GRPNO, F1F2, Units + 124 AS STATUS, UBCD AS BCDUFD, CAST(BCDF AS int) AS BCDFMT, 0 AS MAXSLPRC, 0 AS BCDXFLAG, CAST(TARE AS int) AS TARE, 0 AS PREPK, ExpireDate AS VALIDDAY, CAST(ABS(SaleDay) AS int) AS SALEDAY, CAST(ABS(SaleTime) AS int) AS SALETIME, CAST(ABS(PackDay) AS int) AS PACKEDDAY, CAST(ABS(PackTime) AS int) AS PACKEDTIME, Code AS EAN, Txt02 AS BRAND, Txt01 AS PRODADD, Txt05 + '\\n' + Txt06 + '\\n' + Txt07 + '\\n' + Txt08 + '\\n' + Txt09 + '\\n' + Txt10 AS DESCRIP, Txt03 AS DESCPRE, Txt04 AS DESCSUF FROM DalbebexItem WHERE (NewArrival = 1)"
                                End If
                            End If

                            Dim resJS As String = String.Empty
                            ' ItemCount takes the shared scaledllCount right after the extract
                            ' call and before SendPlus or any other call.
                            resJS = dllutil.extractFromDB(ConStr, ScaleStr)
                            ItemCount = scaledllCount
                            ' SendPlus receives the scale's IpAddress, the text returned by
                            ' extractFromDB and -1, and its string reply decides success below.
                            ' The send runs even when the extract found no items, but nothing is
                            ' then logged or counted.
                            SendPO = dllutil.SendPlus(RowScale2("IpAddress").ToString, resJS, -1)
                            If ItemCount > 0 Then
                                ' The reply text "0x06" counts as success and is stored as "OK".
                                ' Any other reply is stored in SendResult as it is and logged as a
                                ' failure.
                                If SendPO = "0x06" Then
                                    ' The mapped "OK" is also what SendResult stores, so the table
                                    ' shows OK rather than 0x06.
                                    SendPO = "OK"
                                End If
                                ' SendCount rises only for model 3 scales that had items. A model
                                ' 3 scale with nothing to send cannot hold back the flag reset.
                                SendCount += 1
                                If SendPO = "OK" Then
                                    SendOK += 1
                                    ' The update matches on IpAddress, while the log row names
                                    ' this scale's ID.
                                    Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (IpAddress = @IpAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                    CmdScaleR.CommandType = CommandType.Text
                                    CmdScaleR.Parameters.AddWithValue("@SendResult", SendPO)
                                    CmdScaleR.Parameters.AddWithValue("@IpAddress", RowScale2("IpAddress").ToString)
                                    CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " کالا به ترازوی " & RowScale2("MasterAddress").ToString & " ارسال شد")
                                    CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                                    ConScale.Open()
                                    CmdScaleR.ExecuteNonQuery()
                                Else
                                    ' A failed send stores the raw reply in SendResult and writes
                                    ' the failure text. SendOK is not raised, so SendOK and
                                    ' SendCount differ and the flags stay set.
                                    Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (IpAddress = @IpAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                    CmdScaleR.CommandType = CommandType.Text
                                    CmdScaleR.Parameters.AddWithValue("@SendResult", SendPO)
                                    CmdScaleR.Parameters.AddWithValue("@IpAddress", RowScale2("IpAddress").ToString)
                                    CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " خطا: کالا به ترازوی " & RowScale2("MasterAddress").ToString & " ارسال نشد")
                                    CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                                    ConScale.Open()
                                    CmdScaleR.ExecuteNonQuery()
                                End If
                                ConScale.Close()
                            End If
                            ' Both counters are set to 1 only when neither was set yet, so the
                            ' flag reset below still happens. A model 3 scale with items was
                            ' counted above, so a failed model 3 send keeps the items flagged.
                            If SendOK = 0 And SendCount = 0 Then
                                SendOK = 1
                                SendCount = 1
                            End If
                        Next
                        ' ATimer2 is turned back on after the loop. If an error cuts the loop
                        ' short, L0 turns it back on instead.
                        ATimer2.Enabled = True
                    End Using

                    ConItem.Close()
                Else
                    ConItem.Close()
                End If
            End If

            ' Flags are cleared for every item only when SendOK equals SendCount. Otherwise all
            ' items stay flagged, and the whole send repeats on the next tick, including the
            ' queuing for inactive scales. Every block adds its scales to both counters, so one
            ' failed scale of any model keeps the items flagged.
            If SendOK = SendCount Then

                ' This clears every flagged item, including ones left out of the sends by the
                ' price ceilings or a PluDesc of 0.
                Dim CmdRest As New SqlCommand("UPDATE DalbebexItem SET NewArrival = 0 WHERE (NewArrival = 1)", ConItem)
                ' ExecuteNonQuery needs an open connection, unlike Fill, so ConItem is opened and
                ' closed around it.
                CmdRest.CommandType = CommandType.Text
                ConItem.Open()
                CmdRest.ExecuteNonQuery()
                ConItem.Close()
            End If
            '------------------------------------------------------------------------------------------------------
            ConItem.Open()
            ' The resend pass picks active scales that still have unfinished Model 0 queue rows.
            ' Queue rows are set to Off = 1 only after an "OK" reply, so a failed scale is retried
            ' every minute.
            Dim CmdResend0 As New SqlCommand("SELECT DalbebexScale.* FROM (SELECT ScaleID FROM UnSendItem WHERE (Model = 0) AND ([Off] = 0) GROUP BY ScaleID) AS Query INNER JOIN DalbebexScale ON Query.ScaleID = DalbebexScale.ID WHERE (DalbebexScale.Active = 1)", ConItem)
            Dim RdrResend0 As SqlDataReader = CmdResend0.ExecuteReader
            RdrResend0.Read()
            ' The resend passes run on every licensed tick, whatever happened above. Queue rows
            ' are retried even when no item is flagged.
            If RdrResend0.HasRows() Then
                ConItem.Close()
                Using TbScale1 As New DataTable
                    Using CmdScale1b As New SqlCommand("SELECT DalbebexScale.* FROM (SELECT ScaleID FROM UnSendItem WHERE (Model = 0) AND ([Off] = 0) GROUP BY ScaleID) AS Query INNER JOIN DalbebexScale ON Query.ScaleID = DalbebexScale.ID WHERE (DalbebexScale.Active = 1)", ConItem)
                        Using AdpScale1 As New SqlDataAdapter(CmdScale1b)
                            AdpScale1.Fill(TbScale1)
                        End Using
                    End Using
                    ' SendCount and SendOK change here after the flag reset has already run, so
                    ' they no longer affect it in this tick.
                    SendCount = TbScale1.Rows.Count
                    ' Each scale with pending Model 0 rows is sent its queued items and then the
                    ' flagged texts. Its queue rows are marked done only after an OK reply.
                    For Each RowScale1 As DataRow In TbScale1.Rows
                        If RlsType = False Then
                            ' Items are read from the queue by ScaleID rather than by the new
                            ' flag, so items whose flags were already reset are still sent.
                            ' Duplicate queue rows for one item collapse in the GROUP BY. Model 0
                            ' and 1 resends always use the LEFT OUTER JOIN, whatever AllItemS is.
                            ItemStr = "SELECT * FROM (SELECT Code, BarCode, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END AS DirectKey, Price, Name, ExpireDate, Type, NewArrival, MAX(Cat) AS Cat, Section, TARE FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price / 10 AS Price, DalbebexItem.Section, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.NewArrival, DalbebexItem.ExpireDate, DalbebexItem.TARE, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem INNER JOIN UnSendItem ON DalbebexItem.ID = UnSendItem.GoodID LEFT OUTER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.Price < 1000000000) AND (UnSendItem.[Off] = 0) AND (UnSendItem.Model = 0) AND (UnSendItem.ScaleID = " + RowScale1("ID").ToString + ")) Query GROUP BY Code, BarCode, Price, Name, Type, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END, NewArrival, Section, ExpireDate, TARE) Q2 WHERE (DirectKey < 999)"
                        Else
                            ' With RlsType True the resend sends the stored price unchanged, under
                            ' 100,000,000.
                            ItemStr = "SELECT * FROM (SELECT Code, BarCode, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END AS DirectKey, Price, Name, ExpireDate, Type, NewArrival, MAX(Cat) AS Cat, Section, TARE FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price, DalbebexItem.Section, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.NewArrival, DalbebexItem.ExpireDate, DalbebexItem.TARE, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem INNER JOIN UnSendItem ON DalbebexItem.ID = UnSendItem.GoodID LEFT OUTER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.Price < 100000000) AND (UnSendItem.[Off] = 0) AND (UnSendItem.Model = 0) AND (UnSendItem.ScaleID = " + RowScale1("ID").ToString + ")) Query GROUP BY Code, BarCode, Price, Name, Type, CASE WHEN Cat = " + RowScale1("ScaleGroup").ToString + " THEN DirectKey ELSE 0 END, NewArrival, Section, ExpireDate, TARE) Q2 WHERE (DirectKey < 999)"
                        End If
                        Dim DaItems As New SqlDataAdapter(ItemStr, ConItem)
                        ds.Tables("Items").Clear()
                        DaItems.Fill(ds, "Items")
                        ' Here ItemCount is this scale's queued item count after grouping, so the
                        ' log shows how many items went out. The first pass logged the opening
                        ' count instead.
                        ItemCount = ds.Tables("Items").Rows.Count

                        ' The target list again includes other model 0/1 scales that are not off
                        ' and share MasterAddress and group, active or not. They receive this
                        ' scale's queued items too.
                        ItemStr = "SELECT MasterAddress, IpAddress, ReceptionPortRx, 0 AS Model FROM DalbebexScale WHERE (MasterAddress = @MasterAddress) AND (ScaleGroup = @ScaleGroup) AND ([Off] = 0) AND (DalbebexScale.Model < 2)"
                        Dim DaScales As New SqlDataAdapter(ItemStr, ConItem)
                        DaScales.SelectCommand.Parameters.AddWithValue("@MasterAddress", RowScale1("MasterAddress"))
                        DaScales.SelectCommand.Parameters.AddWithValue("@ScaleGroup", RowScale1("ScaleGroup"))
                        ds.Tables("Scales").Clear()
                        DaScales.Fill(ds, "Scales")

                        Dim rgs(ds.Tables("Items").Rows.Count - 1) As DalbebexRegister
                        Dim scales(ds.Tables("Scales").Rows.Count - 1) As DalbebexScale
                        Dim CheckArg As String = String.Empty
                        scales = GetScales(ds.Tables("Scales"))
                        rgs = GetRegisters()
                        Dim ItemReply As IntPtr = RegistersSend(scales, scales.Length, rgs, rgs.Length, 0, 0)
                        ' The same Nothing rule applies as in the first pass: a null reply fails
                        ' the OK test.
                        CheckArg = Marshal.PtrToStringAnsi(ItemReply)
                        '----------------------------------------------------------Send PO ----------------------------------------------------------------------
                        '-----------------------------------------------------------------------------------------------------------------------
                        ItemStr = "SELECT TOP 100 PERCENT PluDesc AS Code, Txt01, Txt02, Txt03, Txt04, Txt05, Txt06, Txt07, Txt08, Txt09, Txt10 FROM (SELECT * FROM DalbebexItem WHERE (PluDesc > 0) AND (NewArrival = 1)) AS Query WHERE (Txt01 <> N'') OR (Txt02 <> N'') OR (Txt03 <> N'') OR (Txt04 <> N'') OR (Txt05 <> N'') OR (Txt06 <> N'') OR (Txt07 <> N'') OR (Txt08 <> N'') OR (Txt09 <> N'') OR (Txt10 <> N'')"
                        ' As in the first pass, the texts come from items still flagged new, not
                        ' from this scale's queue rows.
                        Dim DaItems2 As New SqlDataAdapter(ItemStr, ConItem)
                        ds.Tables("Items").Clear()
                        DaItems2.Fill(ds, "Items")

                        ' The text send is repeated for each resend scale, with the same flagged
                        ' text rows.
                        Dim rgs2(ds.Tables("Items").Rows.Count * 3 - 1) As DalbebexRegister
                        rgs2 = GetTextRegisters()
                        Dim TextReply As IntPtr = RegistersSend(scales, scales.Length, rgs2, rgs2.Length, 0, 0)
                        If CheckArg = "OK" Then CheckArg = Marshal.PtrToStringAnsi(TextReply)
                        ' If every queued item was filtered out, nothing is written and the queue
                        ' rows stay at Off = 0, so the scale is picked again on the next tick.
                        If ItemCount > 0 Then
                            If Mid(CheckArg, 1, 100) = "OK" Then
                                ' One batch marks the queue rows done, stores the result and
                                ' writes the log. BEGIN...END is not a transaction, so each
                                ' statement commits on its own.
                                Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE UnSendItem SET [Off] = 1 WHERE ([Off] = 0) AND (Model = 0) AND (ScaleID = @ScaleID) UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (MasterAddress = @MasterAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                CmdScaleR.CommandType = CommandType.Text
                                ' @ScaleID serves both the queue update and the log row in the
                                ' batch.
                                CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale1("ID"))
                                CmdScaleR.Parameters.AddWithValue("@SendResult", If(Mid(CheckArg, 1, 100), ""))
                                ' SendResult goes to every scale row with this MasterAddress, as
                                ' in the first pass.
                                CmdScaleR.Parameters.AddWithValue("@MasterAddress", RowScale1("MasterAddress").ToString)
                                CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " کالا به ترازوی " & RowScale1("MasterAddress").ToString & " ارسال شد")
                                ConScale.Open()
                                CmdScaleR.ExecuteNonQuery()
                            Else
                                Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (MasterAddress = @MasterAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                CmdScaleR.CommandType = CommandType.Text
                                CmdScaleR.Parameters.AddWithValue("@SendResult", If(Mid(CheckArg, 1, 100), ""))
                                CmdScaleR.Parameters.AddWithValue("@MasterAddress", RowScale1("MasterAddress").ToString)
                                CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " خطا: کالا به ترازوی " & RowScale1("MasterAddress").ToString & " ارسال نشد")
                                CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale1("ID"))
                                ConScale.Open()
                                CmdScaleR.ExecuteNonQuery()
                            End If
                            ConScale.Close()
                        End If
                        If CheckArg = "OK" Then
                            SendOK += 1
                        End If
                    Next
                End Using
                ConItem.Close()
            Else
                ConItem.Close()
            End If
            '-----------------------------------------------------------------------------------------------
            ConItem.Open()
            ' The resend pass picks active scales with unfinished Model 2 queue rows.
            Dim CmdResend2 As New SqlCommand("SELECT DalbebexScale.* FROM (SELECT ScaleID FROM UnSendItem WHERE (Model = 2) AND ([Off] = 0) GROUP BY ScaleID) AS Query INNER JOIN DalbebexScale ON Query.ScaleID = DalbebexScale.ID WHERE (DalbebexScale.Active = 1)", ConItem)
            Dim RdrResend2 As SqlDataReader = CmdResend2.ExecuteReader
            RdrResend2.Read()
            ' The model 2 resend mirrors the first model 2 pass, but it takes items from this
            ' scale's queue rows instead of the new flag.
            If RdrResend2.HasRows() Then
                ConItem.Close()
                Using TbScale2 As New DataTable
                    Using CmdScale2b As New SqlCommand("SELECT DalbebexScale.* FROM (SELECT ScaleID FROM UnSendItem WHERE (Model = 2) AND ([Off] = 0) GROUP BY ScaleID) AS Query INNER JOIN DalbebexScale ON Query.ScaleID = DalbebexScale.ID WHERE (DalbebexScale.Active = 1)", ConItem)
                        Using AdpScale2 As New SqlDataAdapter(CmdScale2b)
                            AdpScale2.Fill(TbScale2)
                        End Using
                    End Using
                    For Each RowScale2 As DataRow In TbScale2.Rows
                        If RlsType = False Then
                            ' Items are picked by ScaleID alone; the Model filter appears only
                            ' when the rows are marked done. Type here is the raw Units value,
                            ' mapped to 124/125 below, so DalbebexItem.Status is not used on resend.
                            ' NewArrival is fixed at 1.
                            ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(DalbebexItem.ItemCode)) + DalbebexItem.ItemCode AS ItemCode, DalbebexItem.[Desc] AS Name, DalbebexItem.Price / 10 AS Price, DalbebexItem.Units AS Type, DalbebexItem.Section, DalbebexItem.F1F2, DalbebexItem.LFMT, DalbebexItem.BCDF, DalbebexItem.UBCD, DalbebexItem.VATNO, DalbebexItem.TARE, DalbebexItem.ExpireDate, DalbebexItem.Txt07, DalbebexItem.Txt08, DalbebexItem.Txt09, ABS(DalbebexItem.SaleDay) AS SaleDay, ABS(DalbebexItem.SaleTime) AS SaleTime, ABS(DalbebexItem.PackDay) AS PackDay, ABS(DalbebexItem.PackTime) AS PackTime, 1 AS NewArrival FROM DalbebexItem INNER JOIN UnSendItem ON DalbebexItem.ID = UnSendItem.GoodID WHERE (DalbebexItem.Price < 1000000000) AND (UnSendItem.[Off] = 0) AND (UnSendItem.ScaleID = @ScaleID)) AS Query"
                        Else
                            ' With RlsType True the stored price goes out unchanged, under
                            ' 100,000,000.
                            ItemStr = "SELECT PluDesc, BLCNO, ItemCode, Name, Price, Type, Section, F1F2, LFMT, BCDF, UBCD, VATNO, CAST(TARE AS int) AS TARE, ExpireDate, Txt07, Txt08, Txt09, SaleDay, SaleTime, PackDay, PackTime, NewArrival FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BLCNO, SUBSTRING(N'0000000000000', 1, 5 - LEN(DalbebexItem.ItemCode)) + DalbebexItem.ItemCode AS ItemCode, DalbebexItem.[Desc] AS Name, DalbebexItem.Price, DalbebexItem.Units AS Type, DalbebexItem.Section, DalbebexItem.F1F2, DalbebexItem.LFMT, DalbebexItem.BCDF, DalbebexItem.UBCD, DalbebexItem.VATNO, DalbebexItem.TARE, DalbebexItem.ExpireDate, DalbebexItem.Txt07, DalbebexItem.Txt08, DalbebexItem.Txt09, ABS(DalbebexItem.SaleDay) AS SaleDay, ABS(DalbebexItem.SaleTime) AS SaleTime, ABS(DalbebexItem.PackDay) AS PackDay, ABS(DalbebexItem.PackTime) AS PackTime, 1 AS NewArrival FROM DalbebexItem INNER JOIN UnSendItem ON DalbebexItem.ID = UnSendItem.GoodID WHERE (DalbebexItem.Price < 100000000) AND (UnSendItem.[Off] = 0) AND (UnSendItem.ScaleID = @ScaleID)) AS Query"
                        End If
                        Dim DaItems As New SqlDataAdapter(ItemStr, ConItem)
                        ' ScaleID goes in as a parameter here, while the model 0 and model 3
                        ' resend queries paste it into the SQL text.
                        DaItems.SelectCommand.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                        ds.Tables("Items").Clear()
                        DaItems.Fill(ds, "Items")
                        ' The rows come from a plain join with no GROUP BY. An item queued twice
                        ' for this scale is read twice and added to ItemList twice.
                        ItemCount = ds.Tables("Items").Rows.Count
                        ' SendCount is reused here as a flag showing whether any row was read for
                        ' this scale. It is reset to 0 for each scale.
                        SendCount = 0
                        For Each RowItem As DataRow In ds.Tables("Items").Rows
                            SendCount = 1
                            Dim NewPlus As New Saba.PluItem
                            NewPlus.PLUNO = RowItem("PluDesc").ToString
                            NewPlus.ITEMCODE = RowItem("ItemCode").ToString
                            NewPlus.BLCNO = RowItem("BLCNO").ToString
                            NewPlus.PLUNAME = WriteInput2(RowItem("Name").ToString)
                            ' Units 0 gives STATUS 124; any other value gives 125.
                            If Convert.ToInt16(RowItem("Type").ToString) = 0 Then
                                NewPlus.STATUS = 124
                            Else
                                NewPlus.STATUS = 125
                            End If
                            ' SLPRC carries the query's price, which is divided by 10 when RlsType
                            ' is False.
                            NewPlus.SLPRC = RowItem("Price").ToString
                            NewPlus.GRPNO = RowItem("Section").ToString
                            NewPlus.F1F2 = RowItem("F1F2").ToString
                            NewPlus.WTUNIT = 0
                            NewPlus.BCDTYP = 0
                            NewPlus.LFMT = RowItem("LFMT").ToString
                            NewPlus.VDAY = RowItem("ExpireDate").ToString
                            ' TARE was cast to int in the query, so the value arrives without a
                            ' fraction.
                            NewPlus.TARE = RowItem("Tare").ToString
                            NewPlus.QTY = 1
                            NewPlus.TAGNO = 0
                            NewPlus.PLUFONT = 1
                            NewPlus.DSCFONT = 1
                            NewPlus.INGRE = WriteInput2(RowItem("Txt07").ToString)
                            NewPlus.NQTY = WriteInput2(RowItem("Txt08").ToString)
                            NewPlus.DSC = WriteInput2(RowItem("Txt09").ToString)
                            NewPlus.INGREFONT = 1
                            NewPlus.TXNO = RowItem("VatNo").ToString
                            NewPlus.PDAY = RowItem("SaleDay").ToString
                            NewPlus.PTIM = RowItem("SaleTime").ToString
                            NewPlus.SDAY = RowItem("PackDay").ToString
                            NewPlus.STIM = RowItem("PackTime").ToString
                            '------------------------------------------add--------------------------------------------------
                            ItemList.Add(NewPlus)
                            ' Each item adds the same 8 ms pause on the timer thread as in the
                            ' first model 2 pass.
                            Threading.Thread.Sleep(8)
                        Next

                        ' The socket send runs only when at least one row was read for this scale.
                        If SendCount > 0 Then
                            Saba.Socket.sendPlusToScale(RowScale2("IpAddress").ToString, ItemList)
                            ItemList.Clear()
                            If ItemCount > 0 Then
                                ' Queue rows are marked done only after a send that returned
                                ' without an error.
                                Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE UnSendItem SET [Off] = 1 WHERE ([Off] = 0) AND (Model = 2) AND (ScaleID = @ScaleID) UPDATE DalbebexScale SET SendResult = N'OK', SendPopUp = 1 WHERE (IpAddress = @IpAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                CmdScaleR.CommandType = CommandType.Text
                                CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                                CmdScaleR.Parameters.AddWithValue("@IpAddress", RowScale2("IpAddress").ToString)
                                CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " کالا به ترازوی " & RowScale2("MasterAddress").ToString & " ارسال شد")
                                ConScale.Open()
                                CmdScaleR.ExecuteNonQuery()
                                ConScale.Close()
                                SendOK = 1
                                SendCount = 1
                            End If
                        End If
                    Next
                End Using
                ConItem.Close()
            Else
                ConItem.Close()
            End If
            '--------------------------------------------Avery-----------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            ConItem.Open()
            ' The resend pass picks active scales with unfinished Model 3 queue rows, using the
            ' same 0x06/OK rule as the first model 3 pass.
            Dim CmdResend3 As New SqlCommand("SELECT DalbebexScale.* FROM (SELECT ScaleID FROM UnSendItem WHERE (Model = 3) AND ([Off] = 0) GROUP BY ScaleID) AS Query INNER JOIN DalbebexScale ON Query.ScaleID = DalbebexScale.ID WHERE (DalbebexScale.Active = 1)", ConItem)
            Dim RdrResend3 As SqlDataReader = CmdResend3.ExecuteReader
            RdrResend3.Read()
            ' The model 3 resend has no gate on flagged items, unlike the first model 3 pass. It
            ' runs whenever an active scale has pending Model 3 rows.
            If RdrResend3.HasRows() Then
                ConItem.Close()
                Using TbScale2 As New DataTable
                    Using CmdScale2b As New SqlCommand("SELECT DalbebexScale.* FROM (SELECT ScaleID FROM UnSendItem WHERE (Model = 3) AND ([Off] = 0) GROUP BY ScaleID) AS Query INNER JOIN DalbebexScale ON Query.ScaleID = DalbebexScale.ID WHERE (DalbebexScale.Active = 1)", ConItem)
                        Using AdpScale2 As New SqlDataAdapter(CmdScale2b)
                            AdpScale2.Fill(TbScale2)
                        End Using
                    End Using
                    ' ATimer2 is off during the resend loop as well. L0 turns it back on if the
                    ' loop fails.
                    ATimer2.Enabled = False
                    For Each RowScale2 As DataRow In TbScale2.Rows
                        If RlsType = False Then
                            ' Items are read from the queue by ScaleID with no price filter.
                            ' ScaleID is pasted into the SQL text.
                            ScaleStr = "SELECT DalbebexItem.PluDesc AS PLUNO, DalbebexItem.ItemCode AS ITEMCODE, DalbebexItem.[Desc] AS PLUNAME, DalbebexItem.Units AS WTUNIT, CONVERT(int, DalbebexItem.Price / 10) AS SLPRC, CAST(DalbebexItem.LFMT AS int) AS LFMT, DalbebexItem.Section AS GRPNO, DalbebexItem.F1F2, DalbebexItem.Units + 124 AS STATUS, DalbebexItem.UBCD AS BCDUFD, CAST(DalbebexItem.BCDF AS int) AS BCDFMT, 0 AS MAXSLPRC, 0 AS BCDXFLAG, CAST(DalbebexItem.TARE AS int) AS TARE, 0 AS PREPK, DalbebexItem.ExpireDate AS VALIDDAY, CAST(ABS(DalbebexItem.SaleDay) AS int) AS SALEDAY, CAST(ABS(DalbebexItem.SaleTime) AS int) AS SALETIME, CAST(ABS(DalbebexItem.PackDay) AS int) AS PACKEDDAY, CAST(ABS(DalbebexItem.PackTime) AS int) AS PACKEDTIME, DalbebexItem.Code AS EAN, DalbebexItem.Txt02 AS BRAND, DalbebexItem.Txt01 AS PRODADD, DalbebexItem.Txt05 + '\\n' + DalbebexItem.Txt06 + '\\n' + DalbebexItem.Txt07 + '\\n' + DalbebexItem.Txt08 + '\\n' + DalbebexItem.Txt09 + '\\n' + DalbebexItem.Txt10 AS DESCRIP, DalbebexItem.Txt03 AS DESCPRE, DalbebexItem.Txt04 AS DESCSUF FROM DalbebexItem INNER JOIN UnSendItem ON DalbebexItem.ID = UnSendItem.GoodID WHERE (UnSendItem.[Off] = 0) AND (UnSendItem.ScaleID = " + RowScale2("ID").ToString + ")"
                        Else
                            ' These texts have no GROUP BY. Duplicate queue rows for one item give
                            ' duplicate rows to the extract.
                            ScaleStr = "SELECT DalbebexItem.PluDesc AS PLUNO, DalbebexItem.ItemCode AS ITEMCODE, DalbebexItem.[Desc] AS PLUNAME, DalbebexItem.Units AS WTUNIT, CONVERT(int, DalbebexItem.Price) AS SLPRC, CAST(DalbebexItem.LFMT AS int) AS LFMT, DalbebexItem.Section AS GRPNO, DalbebexItem.F1F2, DalbebexItem.Units + 124 AS STATUS, DalbebexItem.UBCD AS BCDUFD, CAST(DalbebexItem.BCDF AS int) AS BCDFMT, 0 AS MAXSLPRC, 0 AS BCDXFLAG, CAST(DalbebexItem.TARE AS int) AS TARE, 0 AS PREPK, DalbebexItem.ExpireDate AS VALIDDAY, CAST(ABS(DalbebexItem.SaleDay) AS int) AS SALEDAY, CAST(ABS(DalbebexItem.SaleTime) AS int) AS SALETIME, CAST(ABS(DalbebexItem.PackDay) AS int) AS PACKEDDAY, CAST(ABS(DalbebexItem.PackTime) AS int) AS PACKEDTIME, DalbebexItem.Code AS EAN, DalbebexItem.Txt02 AS BRAND, DalbebexItem.Txt01 AS PRODADD, DalbebexItem.Txt05 + '\\n' + DalbebexItem.Txt06 + '\\n' + DalbebexItem.Txt07 + '\\n' + DalbebexItem.Txt08 + '\\n' + DalbebexItem.Txt09 + '\\n' + DalbebexItem.Txt10 AS DESCRIP, DalbebexItem.Txt03 AS DESCPRE, DalbebexItem.Txt04 AS DESCSUF FROM DalbebexItem INNER JOIN UnSendItem ON DalbebexItem.ID = UnSendItem.GoodID WHERE (UnSendItem.[Off] = 0) AND (UnSendItem.ScaleID = " + RowScale2("ID").ToString + ")"
                        End If

                        Dim resJS As String = String.Empty
                        resJS = dllutil.extractFromDB(ConStr, ScaleStr)
                        ' ItemCount takes scaledllCount straight after the extract, as in the
                        ' first model 3 pass.
                        ItemCount = scaledllCount
                        SendPO = dllutil.SendPlus(RowScale2("IpAddress").ToString, resJS, -1)
                        If SendPO = "0x06" Then
                            SendPO = "OK"
                        End If
                        ' When no items are extracted, nothing is written and the queue rows stay
                        ' at Off = 0, so the scale is picked again on the next tick.
                        If ItemCount > 0 Then
                            If SendPO = "OK" Then

                                ' Only an OK reply marks the queue rows done. Otherwise they stay
                                ' queued for the next tick.
                                Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE UnSendItem SET [Off] = 1 WHERE ([Off] = 0) AND (Model = 3) AND (ScaleID = @ScaleID) UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (IpAddress = @IpAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                CmdScaleR.CommandType = CommandType.Text
                                CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                                ' SendPO already holds "OK" here, because the 0x06 mapping runs
                                ' before this test.
                                CmdScaleR.Parameters.AddWithValue("@SendResult", SendPO)
                                CmdScaleR.Parameters.AddWithValue("@IpAddress", RowScale2("IpAddress").ToString)
                                CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " کالا به ترازوی " & RowScale2("MasterAddress").ToString & " ارسال شد")
                                ConScale.Open()
                                CmdScaleR.ExecuteNonQuery()
                            Else
                                Dim CmdScaleR As New Data.SqlClient.SqlCommand("BEGIN UPDATE DalbebexScale SET SendResult = @SendResult, SendPopUp = 1 WHERE (IpAddress = @IpAddress) INSERT INTO DalbebexLog (LogDesc, ScaleID, Type) VALUES (@LogDesc, @ScaleID, 1) END", ConScale)
                                CmdScaleR.CommandType = CommandType.Text
                                CmdScaleR.Parameters.AddWithValue("@SendResult", SendPO)
                                CmdScaleR.Parameters.AddWithValue("@IpAddress", RowScale2("IpAddress").ToString)
                                CmdScaleR.Parameters.AddWithValue("@LogDesc", ". تعداد " & ItemCount & " خطا: کالا به ترازوی " & RowScale2("MasterAddress").ToString & " ارسال نشد")
                                CmdScaleR.Parameters.AddWithValue("@ScaleID", RowScale2("ID"))
                                ConScale.Open()
                                CmdScaleR.ExecuteNonQuery()
                            End If
                            ConScale.Close()
                        End If
                    Next
                    ' ATimer2 is turned back on after the resend loop.
                    ATimer2.Enabled = True
                End Using
                ConItem.Close()
            Else
                ConItem.Close()
            End If
        End If
        ' On a normal exit the timer is re-armed for one minute.
        ATimer.Interval = 60000
        ATimer.Enabled = True
        ' Exit Sub keeps the normal path from running on into the L0 block.
        Exit Sub
' On the error exit the timer is re-armed the same way, so one failing tick never stops the
' service. The sales timer, turned off around the model 3 sends, is turned back on, and the
' connections are closed.
L0:
        ATimer.Interval = 60000
        ATimer.Enabled = True
        ' ATimer2 is turned on even on a tick that never turned it off, such as one that failed
        ' before reaching any model 3 code.
        ATimer2.Enabled = True
        ' Calling Close on an already closed SqlConnection does nothing. L0 can therefore close
        ' both connections without knowing which one the error left open.
        ConItem.Close()
        ConScale.Close()
    End Sub

End Class
