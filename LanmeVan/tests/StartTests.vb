Imports Xunit

Public Class StartTests
    Inherits ServiceTest

    <Fact>
    Public Sub StartCreatesSchemaReadsSettingsAndLogsLicence()
        StartService()
        Dim Tables As List(Of String) = Names("SELECT name FROM sysobjects")
        For Each Name As String In {"DalbebexSale", "DalbebexScale", "DalbebexItem", "DalbebexSection", "DalbebexItemScale", "FactSetting", "DalbebexLog", "UnSendItem", "ViewSale"}
            Assert.Contains(Name, Tables)
        Next
        Assert.Contains("Active", Columns("DalbebexScale"))
        Assert.Contains("Status", Columns("DalbebexItem"))
        ' Each start logs one type 18 row with the licence state; this first service was started
        ' unlicensed.
        Assert.Equal("Has Licened =  False", Scalar("SELECT LogDesc FROM DalbebexLog WHERE (Type = 18)"))
        Exec("INSERT INTO DalbebexSale (TotalBytes, ScaleNo) VALUES (@p0, @p1)", "sale", 1)
        ' ViewSale passes a DalbebexSale row through, so the TotalBytes written here can be read
        ' back from the view.
        Assert.Equal("sale", Scalar("SELECT TotalBytes FROM ViewSale"))

        Exec("INSERT INTO FactSetting (PcIP, RlsType, AllItemS) VALUES (@p0, @p1, @p2)", "127.0.0.9", False, False)
        ' The column count is taken before the second start, to show that a second start on an
        ' existing schema adds no columns.
        Dim Schema As Integer = Table("SELECT * FROM syscolumns").Rows.Count
        Dim Second As TestService = StartService()
        ' The second start loads the single FactSetting row into its PcIp, RlsType and AllItemS
        ' fields.
        Assert.Equal("127.0.0.9", Second.Field("PcIp"))
        Assert.False(Second.Field("RlsType"))
        Assert.False(Second.Field("AllItemS"))
        Assert.Equal(Schema, Table("SELECT * FROM syscolumns").Rows.Count)
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM DalbebexLog WHERE (Type = 18)"))
    End Sub

    <Fact>
    Public Sub StartUpgradesOlderTables()
        ' These tables are created with an older, narrower set of columns, and one row is inserted
        ' before the start so that the upgrade must keep it.
        Exec("CREATE TABLE DalbebexScale (ID int NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), MasterAddress nvarchar(20) NOT NULL DEFAULT (''), IpAddress nvarchar(15) NOT NULL DEFAULT (''), ReceptionPortRx int NOT NULL DEFAULT (3001), SendPortTx int NOT NULL DEFAULT (3000), Model tinyint NOT NULL DEFAULT (0), [Off] bit NOT NULL DEFAULT (0))")
        Exec("CREATE TABLE FactSetting (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), PcIP nvarchar(15) NOT NULL default (''))")
        Exec("CREATE TABLE DalbebexSale (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), TotalBytes nvarchar(130) NOT NULL DEFAULT (''), Saat datetime NOT NULL DEFAULT (getdate()), ScaleNo tinyint NOT NULL DEFAULT (0), RecieptNo int NOT NULL DEFAULT (0), GoodID bigint NOT NULL DEFAULT (0), Amount float NOT NULL DEFAULT (0), Price float NOT NULL DEFAULT (0), RowPrice float NOT NULL DEFAULT (0), FinalPrice float NOT NULL DEFAULT (0))")
        ' The model 2 row carries the old Off flag; the model 0 row is the one that later gets an
        ' export thread.
        Exec("INSERT INTO DalbebexScale (MasterAddress, IpAddress, Model, [Off]) VALUES (@p0, @p1, @p2, @p3)", "4", "127.0.0.8", 2, True)
        Exec("INSERT INTO DalbebexScale (MasterAddress, IpAddress, Model) VALUES (@p0, @p1, @p2)", "5", "127.0.0.31", 0)
        Dim Service As TestService = StartService()
        ' The start adds the missing columns to the existing tables and creates ViewSale over the
        ' widened DalbebexSale.
        For Each Name As String In {"ScaleGroup", "SendPopUp", "Active", "SendResult"}
            Assert.Contains(Name, Columns("DalbebexScale"))
        Next
        For Each Name As String In {"RlsType", "Activity", "Desc", "AllItemS"}
            Assert.Contains(Name, Columns("FactSetting"))
        Next
        For Each Name As String In {"ScaleDate", "PluDesc", "Code", "ItemCode", "ClientKey", "Off"}
            Assert.Contains(Name, Columns("DalbebexSale"))
        Next
        Assert.Contains("ViewSale", Names("SELECT name FROM sysobjects"))
        ' DataLoad runs to its end: the model 0 scale gets its export thread.
        Assert.True(CType(Service.Field("oExportScaleThread"), Threading.Thread())(0).IsAlive)
        ' A row that was there before the upgrade gets ScaleGroup 0.
        Assert.Equal(CByte(0), Scalar("SELECT ScaleGroup FROM DalbebexScale WHERE (MasterAddress = @p0)", "4"))
    End Sub

    <Fact>
    Public Sub StatusTimerMarksAScaleOnlineOnce()
        Dim Service As TestService = StartService()
        ' The scale is inserted inactive, so OnTimer3 must change it.
        Exec("INSERT INTO FactSetting (PcIP) VALUES (@p0)", "127.0.0.1")
        Exec("INSERT INTO DalbebexScale (MasterAddress, IpAddress, Model, Active) VALUES (@p0, @p1, @p2, @p3)", "7", "127.0.0.8", 2, False)
        ' The status tick sets the scale Active, writes one log row naming master 7 and records
        ' the tick's time in Activity.
        Service.Tick("OnTimer3")
        Assert.True(Scalar("SELECT Active FROM DalbebexScale WHERE (MasterAddress = @p0)", "7"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexLog WHERE (LogDesc LIKE @p0)", "%7%"))
        ' Activity is a day count from the same base that Days uses; 0.01 day, about fourteen
        ' minutes, allows for the time between tick and check.
        Dim Days As Double = (DateTime.Now - New DateTime(1900, 1, 1)).TotalDays
        Assert.InRange(CDbl(Scalar("SELECT Activity FROM FactSetting")), Days - 0.01, Days + 0.01)
        ' The scale is already active, so a second tick adds no log row.
        Service.Tick("OnTimer3")
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexLog WHERE (LogDesc LIKE @p0)", "%7%"))
    End Sub

    <Fact>
    Public Sub StopEndsTheExportThreads()
        ' The first service creates the tables, so the scale row can be inserted before the second
        ' service starts.
        StartService()
        Exec("INSERT INTO DalbebexScale (MasterAddress, IpAddress, Model, Active) VALUES (@p0, @p1, @p2, @p3)", "3", "127.0.0.30", 0, True)
        Dim Service As TestService = StartService()
        ' The second start finds the one model 0 scale and gives it a single live export thread.
        Dim Threads() As Threading.Thread = Service.Field("oExportScaleThread")
        Assert.Single(Threads)
        Assert.True(Threads(0).IsAlive)
        ' Stopping the service must end that thread before StopService returns.
        Service.StopService()
        Assert.False(Threads(0).IsAlive)
    End Sub
End Class
