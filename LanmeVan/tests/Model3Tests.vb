Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Model 3 through scaledll, the cmd.exe stand-in and the driver stand-in. The driver runs in the
''' service's folder, which is the working directory as the service is started.
''' </summary>
Public Class Model3Tests
    Inherits ServiceTest

    Public Sub New()
        ' The scaledll driver is looked for relative to the working directory, so each test starts
        ' from the service's folder, as the service itself does.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' As in a new run of the service, no PLUs have been counted yet.
        Global.LanmeVan.Globals.scaledllCount = 0
    End Sub

    Private Sub AddItems()
        ' The first item fills every field the driver maps; the second leaves ItemCode, Units,
        ' TARE and ExpireDate to their column defaults.
        Exec("INSERT INTO DalbebexItem (PluDesc, Code, ItemCode, [Desc], Section, Units, Price, TARE, ExpireDate, NewArrival) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 1)", 12, "12345", "42", "سيب", 5, 1, 1250, 15, 3)
        Exec("INSERT INTO DalbebexItem (PluDesc, Code, [Desc], Section, Price, NewArrival) VALUES (@p0, @p1, @p2, @p3, @p4, 1)", 13, "13", "Pear", 2, 990)
    End Sub

    Private Function StoredPlus(ByVal Ip As String) As JArray
        Return JObject.Parse(File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("SCALES_DIR"), Ip, "plus.json")))("plus")
    End Function

    ''' <summary>Two transactions: the first of two lines, the second of one.</summary>
    Private Sub AddTransactions(ByVal Ip As String)
        ' Transaction 1 has two lines: idplu 12 matches an item, while idplu 99 matches none and
        ' uses wtunit 12289. Transaction 2 has a single line for idplu 13.
        File.WriteAllText(Path.Combine(Folder(Ip), "transactions.json"),
            "{""txns"":[{""id"":1,""txndt"":""2026-12-15 10:30:00"",""pays"":[{""pamt"":4500}],""dts"":[" &
            "{""idplu"":12,""wtunit"":1,""wgtqty"":1250,""slamt"":1500,""slprc"":1200}," &
            "{""idplu"":99,""wtunit"":12289,""wgtqty"":3,""slamt"":3000,""slprc"":1000}]}," &
            "{""id"":2,""txndt"":""2027-03-21 08:05:00"",""pays"":[{""pamt"":990}],""dts"":[" &
            "{""idplu"":13,""wtunit"":1,""wgtqty"":1000,""slamt"":990,""slprc"":990}]}]}")
    End Sub

    ''' <summary>Runs Action with PATH set to Value, then puts PATH back.</summary>
    Private Shared Sub WithPath(ByVal Value As String, ByVal Action As Action)
        Dim Saved As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Value)
        Try
            Action()
        Finally
            ' PATH is restored in Finally, so a failing assertion inside Action cannot leave later
            ' tests with the narrowed PATH.
            Environment.SetEnvironmentVariable("PATH", Saved)
        End Try
    End Sub

    <Fact>
    Public Sub TickSendsItemsAndTheScaleHoldsThem()
        ' WithFolder is left True, so the scale has a folder and the driver can store plus.json
        ' there.
        Dim Service As TestService = StartWithScale("1", "127.0.3.1", 3, True)
        AddItems()
        Service.Tick("OnTimer")

        Dim Plus As JArray = StoredPlus("127.0.3.1")
        Assert.Equal(2, Plus.Count)
        Dim Apple As JToken = Plus(0)
        ' Fields map from the row: id from PluDesc, slprc from Price, idgrp from Section, tare
        ' from TARE and vday from ExpireDate; Units 1 gives status 125, the 7D of the model 2
        ' frame.
        Assert.Equal(12, CInt(Apple("id")))
        Assert.Equal(1250, CInt(Apple("slprc")))
        Assert.Equal(5, CInt(Apple("idgrp")))
        Assert.Equal(125, CInt(Apple("status")))
        Assert.Equal(1, CInt(Apple("wtunit")))
        Assert.Equal(15, CInt(Apple("tare")))
        Assert.Equal(3, CInt(Apple("vday")))
        Assert.Equal(17, CInt(Apple("lfmt")))
        Assert.Equal("سیب", CStr(Apple("name")))
        Assert.Equal("12345", CStr(Apple("ean")))
        Assert.Equal("OK", Scalar("SELECT SendResult FROM DalbebexScale"))
        ' The log text includes the number of items sent, here 2, between spaces.
        Assert.Contains(" 2 ", Scalar("SELECT LogDesc FROM DalbebexLog WHERE (ScaleID = @p0) AND (Type = 1)", ScaleID("127.0.3.1")))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)"))

        ' The driver reads back what the scale holds, whatever the working directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        ' getSinglePlu must find the driver from the temp directory as well, and the working
        ' directory is put back afterwards for the later ticks.
        Dim OnePlu As JArray = JObject.Parse(Service.dllutil.getSinglePlu("127.0.3.1", 13))("plus")
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Assert.Equal("Pear", CStr(OnePlu.Single()("name")))
    End Sub

    <Fact>
    Public Sub UnreachableScaleGetsTheDriversErrorCode()
        Dim Service As TestService = StartWithScale("2", "127.0.3.2", 3, True, WithFolder:=False)
        AddItems()
        Service.Tick("OnTimer")
        Assert.Equal("0x1", Scalar("SELECT SendResult FROM DalbebexScale"))
        Assert.Contains("ارسال نشد", Scalar("SELECT LogDesc FROM DalbebexLog WHERE (ScaleID = @p0)", ScaleID("127.0.3.2")))
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)"))
    End Sub

    <Fact>
    Public Sub DriverThatCannotStartKeepsTheItemsFlaggedAndTheSalesTimerOn()
        Dim Service As TestService = StartWithScale("6", "127.0.3.6", 3, True)
        AddItems()
        WithPath("/usr/bin:/bin", Sub() Assert.Contains("ATimer2", Service.Tick("OnTimer")))
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)"))
        Assert.Equal("", Scalar("SELECT SendResult FROM DalbebexScale"))
    End Sub

    <Fact>
    Public Sub DriverErrorWithoutAReadableCodeIsAnError()
        Dim Service As TestService = StartService()
        Dim Fake As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        For Each Output As String In {"error: no answer from 127.0.3.20", "error: 20ab1"}
            File.WriteAllText(Path.Combine(Fake, "cmd.exe"), "#!/bin/sh" & vbLf & "read line" & vbLf & "echo '" & Output & "'" & vbLf)
            ' The script needs the execute bit before PATH lookup will run it.
            Process.Start("chmod", "+x " & Path.Combine(Fake, "cmd.exe")).WaitForExit()
            WithPath(Fake & ":" & Environment.GetEnvironmentVariable("PATH"),
                     Sub()
                         Assert.Equal("0x0", Service.dllutil.SendPlus("127.0.3.20", "plus.json"))
                         Assert.Equal("0x0", Service.dllutil.GetTransactions("127.0.3.20", "trans_text.json"))
                     End Sub)
        Next
        Directory.Delete(Fake, True)
    End Sub

    <Fact>
    Public Sub ItemsOfAModel2GroupDoNotGateTheModel3Send()
        ' A first service creates the schema, so the FactSetting row can be inserted before the
        ' second service starts and reads AllItemS 0.
        StartService()
        Exec("INSERT INTO FactSetting (PcIP, RlsType, AllItemS) VALUES (@p0, 1, 0)", "127.0.0.1")
        Dim Service As TestService = StartWithScale("8", "127.0.3.8", 3, True)
        AddScale("9", "127.0.3.9", 2, True)
        ' Each scale's ScaleGroup becomes its model, so the model 3 scale is group 3 and the model
        ' 2 scale is group 2.
        Exec("UPDATE DalbebexScale SET ScaleGroup = Model")
        AddItems()
        ' Every item is linked to group 3 only, and the model 3 scale must still receive both
        ' items even though the model 2 scale gets nothing.
        Exec("INSERT INTO DalbebexItemScale (ItemID, ScaleGroup) SELECT ID, 3 FROM DalbebexItem")
        Service.Tick("OnTimer")
        Assert.Equal(2, StoredPlus("127.0.3.8").Count)
    End Sub

    <Fact>
    Public Sub ConnectionsGoBackToThePool()
        Dim Service As TestService = StartService()
        ' With a pool of one and a two-second connect timeout, any connection that is not returned
        ' makes the next open time out.
        Dim OneConnection As String = Db.ConStr & ";Max Pool Size=1;Connect Timeout=2"
        Service.SetField("ConStr", OneConnection)
        AddItems()
        For Each Pass As Integer In {1, 2}
            Dim Batch As String = Service.dllutil.extractFromDB(OneConnection, "SELECT PluDesc AS PLUNO FROM DalbebexItem")
            ' extractFromDB returns a file name relative to myAssemblyPath, and the file holds the
            ' batch as a JSON object with a "plus" key.
            Assert.StartsWith("{""plus"":", File.ReadAllText(Global.LanmeVan.Globals.myAssemblyPath & Batch))
        Next
        ' A sales tick without a model 3 scale, then one whose transaction lacks its fields.
        Service.Tick("OnTimer2")
        ' The transaction file is written before the scale row exists, because Folder would delete
        ' an existing folder and its contents.
        File.WriteAllText(Path.Combine(Folder("127.0.3.7"), "transactions.json"), "{""txns"":[{""id"":1,""dts"":[{""idplu"":12}]}]}")
        AddScale("7", "127.0.3.7", 3, True)
        Service.Tick("OnTimer2")
        AddTransactions("127.0.3.7")
        Service.Tick("OnTimer2")
        ' Reaching this count with a single pooled connection shows that each earlier tick gave
        ' its connection back.
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM DalbebexSale"))
    End Sub

    <Fact>
    Public Sub InactiveScaleGetsTheQueueOnceActive()
        Dim Service As TestService = StartWithScale("3", "127.0.3.3", 3, False)
        AddItems()
        Service.Tick("OnTimer")
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM UnSendItem WHERE (Model = 3) AND ([Off] = 0)"))
        Exec("UPDATE DalbebexScale SET Active = 1")
        Service.Tick("OnTimer")
        Assert.Equal(2, StoredPlus("127.0.3.3").Count)
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM UnSendItem WHERE ([Off] = 0)"))
    End Sub

    <Fact>
    Public Sub SalesTimerStoresEachTransactionOnce()
        Dim Service As TestService = StartService()
        AddTransactions("127.0.3.4")
        AddScale("4", "127.0.3.4", 3, True)
        AddItems()
        Service.Tick("OnTimer2")

        Dim Lines As DataTable = Table("SELECT * FROM DalbebexSale ORDER BY ID")
        Assert.Equal(2, Lines.Rows.Count)
        Dim Apple As DataRow = Lines.Rows(0)
        ' TotalBytes is a fixed prefix plus the transaction id, ScaleNo is the scale's
        ' MasterAddress, and GoodID is the ID of the item whose PluDesc equals idplu.
        Assert.Equal("Cyvelin:1", Apple("TotalBytes"))
        ' ScaleDate is txndt rewritten in another calendar, in year/month/day hour:minute form.
        Assert.Equal("1405/09/24 10:30", Apple("ScaleDate"))
        Assert.Equal(CByte(4), Apple("ScaleNo"))
        Assert.Equal(CLng(Scalar("SELECT ID FROM DalbebexItem WHERE (PluDesc = 12)")), Apple("GoodID"))
        Assert.Equal("12345", Apple("Code"))
        ' With wtunit 1, wgtqty 1250 is divided by 1000, giving 1.25; slamt, slprc and the
        ' payment's pamt become RowPrice, Price and FinalPrice.
        Assert.Equal(1.25, Apple("Amount"))
        Assert.Equal(1500.0, Apple("RowPrice"))
        Assert.Equal(1200.0, Apple("Price"))
        Assert.Equal(4500.0, Apple("FinalPrice"))
        ' An unmatched idplu gives GoodID 0, and wtunit 12289 keeps the quantity as it is.
        Assert.Equal(0L, Lines.Rows(1)("GoodID"))
        Assert.Equal(3.0, Lines.Rows(1)("Amount"))
        ' The sales tick leaves no trans_text.json in the base directory, and it logs exactly one
        ' type 2 row.
        Assert.False(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "trans_text.json")))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexLog WHERE (Type = 2)"))

        ' Each tick stores one transaction: the second tick adds Pear as row 3, and a third tick
        ' adds nothing more.
        Service.Tick("OnTimer2")
        Dim Pear As DataRow = Table("SELECT * FROM DalbebexSale ORDER BY ID").Rows(2)
        Assert.Equal("Cyvelin:2", Pear("TotalBytes"))
        Assert.Equal("1406/01/01 08:05", Pear("ScaleDate"))
        Service.Tick("OnTimer2")
        Assert.Equal(3, Scalar("SELECT COUNT(*) FROM DalbebexSale"))
    End Sub

    <Fact>
    Public Sub RlsTypeFalseStoresTenTimesTheAmounts()
        StartService()
        ' With RlsType 0, each price is stored at ten times its value: 1500, 1200 and 4500 become
        ' 15000, 12000 and 45000. Amount stays at 1.25.
        Exec("INSERT INTO FactSetting (PcIP, RlsType, AllItemS) VALUES (@p0, 0, 1)", "127.0.0.1")
        Dim Service As TestService = StartService()
        AddTransactions("127.0.3.5")
        AddScale("5", "127.0.3.5", 3, True)
        AddItems()
        Service.Tick("OnTimer2")
        Dim Apple As DataRow = Table("SELECT * FROM DalbebexSale ORDER BY ID").Rows(0)
        Assert.Equal(15000.0, Apple("RowPrice"))
        Assert.Equal(12000.0, Apple("Price"))
        Assert.Equal(45000.0, Apple("FinalPrice"))
        Assert.Equal(1.25, Apple("Amount"))
    End Sub
End Class
