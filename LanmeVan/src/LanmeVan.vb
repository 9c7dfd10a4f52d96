' A Windows service class that prepares a SQL Server database for scale data and then turns its
' contents into arrays for the native Dibalscop.dll calls it imports. DataLoad first creates any
' missing tables, columns and the ViewSale view. It then reads the service settings, fills the
' shared DataSet with the Scales, Items, ExportScales and Sections tables, and only after that
' calls StartExport. GetScales, GetRegisters, GetTextRegisters and GetSection read those DataSet
' tables and build DalbebexScale and DalbebexRegister arrays of fixed-width text records. ConStr
' must hold a connection string before DataLoad runs, and ds must be filled before any of the Get
' functions read it.
Imports System.Data.SqlClient
Imports System.Threading
Imports LanmeVan.dbscaledll
Imports System.Timers
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Security.Cryptography

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class LanmeVan
    Inherits System.ServiceProcess.ServiceBase

    Private Shared OnStartEntered As DateTime
    Private Shared ThreadCreated As DateTime
    ''' <summary>
    ''' Filled only by DataLoad. GetRegisters and GetTextRegisters read its Items table and
    ''' GetSection its Sections table; GetScales receives one of its tables as an argument instead.
    ''' </summary>
    Private ds As New DataSet

    ''' <summary>
    ''' The scale and register counts are passed beside the arrays, so the caller supplies them
    ''' separately from the array lengths.
    ''' </summary>
    <DllImport("Dibalscop.dll", EntryPoint:="RegistersSend")>
    Private Shared Function RegistersSend(ByVal myScales() As DalbebexScale, ByVal numberScales As Integer,
ByVal myRegisters() As DalbebexRegister, ByVal numberRegisters As Integer, ByVal showWindow As Integer, ByVal closeTime As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' serverHandle is passed ByRef, so the native function can write a value back into the
    ''' caller's variable.
    ''' </summary>
    <DllImport("Dibalscop.dll", EntryPoint:="ReadRegister")>
    Private Shared Function ReadRegister(ByRef serverHandle As Integer, ByVal register As Byte(), ByVal scaleIpAddress As String,
ByVal scalePortTx As Integer, ByVal pcIpAddress As String, ByVal pcPorRx As Integer, ByVal timeOut As Integer,
ByVal pathLogs As String) As Integer
    End Function
    ''' <summary>
    ''' GetScales maps a Model value of "0" to this constant and any other non-empty value to
    ''' MODELLSERIES.
    ''' </summary>
    Private Const MODEL500RANGE As String = "500RANGE"
    Private Const MODELLSERIES As String = "LSERIES"

    ''' <summary>
    ''' DataLoad opens every connection with this string, so it has to be set before DataLoad is
    ''' called.
    ''' </summary>
    Private ConStr As String = String.Empty

    Private Licenced As String = String.Empty
    Private ISLicenced As Boolean = False
    Private resultOutput As String = String.Empty

    Private datafilelist As List(Of String) = New List(Of String)
    Private coding As UTF8Encoding = New UTF8Encoding(False)
    Private conn As SqlConnection
    Private ATimer As New System.Timers.Timer
    Private ATimer2 As New System.Timers.Timer
    Private ATimer3 As New System.Timers.Timer
    Private CacheFile As String = String.Empty
    Public dllutil As New scaledll
    ''' <summary>
    ''' Changing this constant also changes the layout of every AGM record, because GetRegisters
    ''' cuts and pads the name halves with it.
    ''' </summary>
    Public Const TIMEOUT As Integer = 20
    Private cancel As Boolean = False
    Private finish As Boolean = False
    Private Addresses() As IPAddress
    Private oExportScaleThread() As Thread
    ''' <summary>
    ''' DataLoad sets PcIp, RlsType and AllItemS from the first FactSetting row. When no row exists,
    ''' PcIp gets a fixed default address, AllItemS becomes True and RlsType keeps its initializer
    ''' of True.
    ''' </summary>
    Private PcIp As String = String.Empty
    Private RlsType As Boolean = True
    Private AllItemS As Boolean
    Private totalRegisters As Integer = 0

    ''' <summary>
    ''' DataLoad sets this to True just before it calls StartExport.
    ''' </summary>
    Private exportContinuous As Boolean
    Private pathLogs As String = ""

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Every schema statement is guarded by IF NOT EXISTS against sysobjects or syscolumns, so
    ''' running DataLoad again on an up-to-date database changes nothing. There is no error handler,
    ''' so a failing statement ends DataLoad before the DataSet is filled or StartExport runs.
    ''' </summary>
    Private Sub DataLoad()
        ' This local variable hides the conn field, so DataLoad never touches the field.
        Dim conn As SqlConnection
        conn = New SqlConnection(ConStr)
        ' The CREATE TABLE statements carry the full column list, while the later ALTER statements
        ' add columns to tables built from an earlier layout. On a newly created table each of
        ' those ALTER checks finds the column already there and does nothing.
        Dim Comm As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'DalbebexSale')) BEGIN CREATE TABLE DalbebexSale (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), TotalBytes nvarchar(130) NOT NULL DEFAULT (''), Saat datetime NOT NULL DEFAULT (getdate()), ScaleDate nvarchar(16) NOT NULL DEFAULT (''), ScaleNo tinyint NOT NULL DEFAULT (0), RecieptNo int NOT NULL DEFAULT (0), GoodID bigint NOT NULL DEFAULT (0), PluDesc int NOT NULL DEFAULT (0), Code nvarchar(20) NOT NULL DEFAULT (''), ItemCode nvarchar(5) NOT NULL DEFAULT (''), Amount float NOT NULL DEFAULT (0), ClientKey nvarchar(5) NOT NULL DEFAULT (''), Price float NOT NULL DEFAULT (0), RowPrice float NOT NULL DEFAULT (0), FinalPrice float NOT NULL DEFAULT (0), [Off] bit NOT NULL DEFAULT (0)) END", conn)
        Comm.CommandType = CommandType.Text
        ' The same SqlConnection is reopened for every statement. Each Close must come before the
        ' next Open, because opening a connection that is already open throws.
        conn.Open()
        Comm.ExecuteNonQuery()
        conn.Close()
        ' The table defaults are ReceptionPortRx 3001 and SendPortTx 3000.
        Dim Comm2 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'DalbebexScale')) BEGIN CREATE TABLE DalbebexScale (ID int NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), MasterAddress nvarchar(20) NOT NULL DEFAULT (''), ScaleGroup tinyint NOT NULL DEFAULT (1), IpAddress nvarchar(15) NOT NULL DEFAULT (''), ReceptionPortRx int NOT NULL DEFAULT (3001), SendPortTx int NOT NULL DEFAULT (3000), Model tinyint NOT NULL DEFAULT (0), [Off] bit NOT NULL DEFAULT (0), SendResult nvarchar(100) Not NULL default (''), SendPopUp bit Not NULL default (0)) END", conn)

        Comm2.CommandType = CommandType.Text
        conn.Open()
        Comm2.ExecuteNonQuery()

        conn.Close()
        Dim Comm3 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'DalbebexItem')) BEGIN CREATE TABLE DalbebexItem (ID int NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), PluDesc int NOT NULL DEFAULT (0), Code nvarchar(20) NOT NULL DEFAULT (''), ItemCode nvarchar(5) NOT NULL DEFAULT (''), [Desc] nvarchar(250) NOT NULL DEFAULT (''), Section tinyint NOT NULL DEFAULT (0), Units tinyint NOT NULL DEFAULT (0), Price float NOT NULL DEFAULT (0), F1F2 nvarchar(2) NOT NULL DEFAULT (''), LFMT nvarchar(2) NOT NULL DEFAULT ('17'), BCDF nvarchar(5) NOT NULL DEFAULT (''), UBCD int NOT NULL DEFAULT (0), VATNO float NOT NULL DEFAULT (1), TARE float NOT NULL DEFAULT (0), ExpireDate tinyint NOT NULL DEFAULT (0), Txt01 nvarchar(20) NOT NULL DEFAULT (''), Txt02 nvarchar(20) NOT NULL DEFAULT (''), Txt03 nvarchar(20) NOT NULL DEFAULT (''), Txt04 nvarchar(20) NOT NULL DEFAULT (''), Txt05 nvarchar(20) NOT NULL DEFAULT (''), Txt06 nvarchar(20) NOT NULL DEFAULT (''), Txt07 nvarchar(20) NOT NULL DEFAULT (''), Txt08 nvarchar(36) NOT NULL DEFAULT (''), Txt09 nvarchar(20) NOT NULL DEFAULT (''), Txt10 nvarchar(20) NOT NULL DEFAULT (''), SaleDay bit NOT NULL DEFAULT (1), SaleTime bit NOT NULL DEFAULT (0), PackDay bit NOT NULL DEFAULT (0), PackTime bit NOT NULL DEFAULT (0), NewArrival bit NOT NULL DEFAULT (0)) END", conn)

        Comm3.CommandType = CommandType.Text
        conn.Open()
        Comm3.ExecuteNonQuery()

        conn.Close()

        Dim Comm4 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'DalbebexSection')) BEGIN CREATE TABLE DalbebexSection (ID tinyint NOT NULL PRIMARY KEY CLUSTERED, [Desc] nvarchar(20) NOT NULL DEFAULT ('')) END", conn)

        Comm4.CommandType = CommandType.Text
        conn.Open()
        Comm4.ExecuteNonQuery()
        conn.Close()

        Dim Comm5 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'DalbebexItemScale')) BEGIN CREATE TABLE DalbebexItemScale (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), Saat datetime NOT NULL default (getdate()), ItemID int NOT NULL DEFAULT (0), ScaleGroup tinyint NOT NULL DEFAULT (1), [Function] int NOT NULL DEFAULT (-1), Picture image NULL, [Off] bit NOT NULL default (0)) END", conn)

        Comm5.CommandType = CommandType.Text
        conn.Open()
        Comm5.ExecuteNonQuery()

        conn.Close()

        Dim Comm6 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'FactSetting')) BEGIN CREATE TABLE FactSetting (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), PcIP nvarchar(15) NOT NULL default (''), RlsType bit Not NULL default (1), AllItemS bit Not NULL default (1), Activity float Not NULL default (0), [Desc] nvarchar(100) Not NULL default ('')) END", conn)

        Comm6.CommandType = CommandType.Text
        conn.Open()
        Comm6.ExecuteNonQuery()

        conn.Close()

        Dim Comm8 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'RlsType') AND (sysobjects.name = N'FactSetting')) BEGIN ALTER TABLE FactSetting ADD RlsType bit Not NULL default (1) END", conn)

        Comm8.CommandType = CommandType.Text
        conn.Open()
        Comm8.ExecuteNonQuery()

        conn.Close()
        ' The check looks only at Activity, so Desc is added in the same statement whenever
        ' Activity is missing.
        Dim Comm9 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'Activity') AND (sysobjects.name = N'FactSetting')) BEGIN ALTER TABLE FactSetting ADD Activity float Not NULL default (0), [Desc] nvarchar(100) Not NULL default ('') END", conn)

        Comm9.CommandType = CommandType.Text
        conn.Open()
        Comm9.ExecuteNonQuery()

        conn.Close()

        Dim Comm7 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'AllItemS') AND (sysobjects.name = N'FactSetting')) BEGIN ALTER TABLE FactSetting ADD AllItemS bit Not NULL default (1) END", conn)

        Comm7.CommandType = CommandType.Text
        conn.Open()
        Comm7.ExecuteNonQuery()

        conn.Close()
        Dim Comm10 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'ScaleDate') AND (sysobjects.name = N'DalbebexSale')) BEGIN ALTER TABLE DalbebexSale ADD ScaleDate nvarchar(16) Not NULL default ('') END", conn)

        Comm10.CommandType = CommandType.Text
        conn.Open()
        Comm10.ExecuteNonQuery()

        conn.Close()
        ' PluDesc, Code and ItemCode are added together, keyed only on PluDesc.
        Dim Comm11 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'PluDesc') AND (sysobjects.name = N'DalbebexSale')) BEGIN ALTER TABLE DalbebexSale ADD PluDesc int NOT NULL DEFAULT (0), Code nvarchar(20) NOT NULL DEFAULT (''), ItemCode nvarchar(5) NOT NULL DEFAULT ('') END", conn)

        Comm11.CommandType = CommandType.Text
        conn.Open()
        Comm11.ExecuteNonQuery()

        conn.Close()
        Dim Comm12 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'ClientKey') AND (sysobjects.name = N'DalbebexSale')) BEGIN ALTER TABLE DalbebexSale ADD ClientKey nvarchar(5) NOT NULL DEFAULT ('') END", conn)

        Comm12.CommandType = CommandType.Text
        conn.Open()
        Comm12.ExecuteNonQuery()

        conn.Close()
        ' ViewSale reads [Off], which an older DalbebexSale lacks.
        Dim Comm23 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'Off') AND (sysobjects.name = N'DalbebexSale')) BEGIN ALTER TABLE DalbebexSale ADD [Off] bit NOT NULL DEFAULT (0) END", conn)

        Comm23.CommandType = CommandType.Text
        conn.Open()
        Comm23.ExecuteNonQuery()

        conn.Close()
        ' Rows already present get ScaleGroup 0 here, while a newly created DalbebexScale defaults to
        ' 1.
        Dim Comm13 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'ScaleGroup') AND (sysobjects.name = N'DalbebexScale')) BEGIN ALTER TABLE DalbebexScale ADD ScaleGroup tinyint NOT NULL DEFAULT (0) END", conn)

        Comm13.CommandType = CommandType.Text
        conn.Open()
        Comm13.ExecuteNonQuery()

        conn.Close()
        Dim Comm14 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'SendPopUp') AND (sysobjects.name = N'DalbebexScale')) BEGIN ALTER TABLE DalbebexScale ADD SendPopUp bit NOT NULL DEFAULT (0) END", conn)

        Comm14.CommandType = CommandType.Text
        conn.Open()
        Comm14.ExecuteNonQuery()

        conn.Close()

        ' The CREATE statement for DalbebexScale has no Active column, so this step also runs on
        ' the very first run, right after that table is created.
        Dim Comm15 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'Active') AND (sysobjects.name = N'DalbebexScale')) BEGIN ALTER TABLE DalbebexScale ADD Active bit NOT NULL DEFAULT (0) END", conn)

        Comm15.CommandType = CommandType.Text
        conn.Open()
        Comm15.ExecuteNonQuery()

        conn.Close()

        Dim Comm16 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'SendResult') AND (sysobjects.name = N'DalbebexScale')) BEGIN ALTER TABLE DalbebexScale ADD SendResult nvarchar(100) Not NULL default ('') END", conn)

        Comm16.CommandType = CommandType.Text
        conn.Open()
        Comm16.ExecuteNonQuery()

        conn.Close()


        Dim Comm17 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'Section') AND (sysobjects.name = N'DalbebexItem')) BEGIN ALTER TABLE DalbebexItem ADD Section tinyint NOT NULL DEFAULT (0) END", conn)

        Comm17.CommandType = CommandType.Text
        conn.Open()
        Comm17.ExecuteNonQuery()

        conn.Close()

        ' One check on ItemCode adds the whole group of label and text columns at once.
        Dim Comm18 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'ItemCode') AND (sysobjects.name = N'DalbebexItem')) BEGIN ALTER TABLE DalbebexItem ADD ItemCode nvarchar(5) NOT NULL DEFAULT (''), F1F2 nvarchar(2) NOT NULL DEFAULT (''), LFMT nvarchar(2) NOT NULL DEFAULT ('17'), BCDF nvarchar(5) NOT NULL DEFAULT (''), UBCD int NOT NULL DEFAULT (0), VATNO float NOT NULL DEFAULT (1), TARE float NOT NULL DEFAULT (0), ExpireDate tinyint NOT NULL DEFAULT (0), SaleDay bit NOT NULL DEFAULT (1), SaleTime bit NOT NULL DEFAULT (0), PackDay bit NOT NULL DEFAULT (0), PackTime bit NOT NULL DEFAULT (0), Txt01 nvarchar(20) NOT NULL DEFAULT (''), Txt02 nvarchar(20) NOT NULL DEFAULT (''), Txt03 nvarchar(20) NOT NULL DEFAULT (''), Txt04 nvarchar(20) NOT NULL DEFAULT (''), Txt05 nvarchar(20) NOT NULL DEFAULT (''), Txt06 nvarchar(20) NOT NULL DEFAULT (''), Txt07 nvarchar(20) NOT NULL DEFAULT (''), Txt08 nvarchar(36) NOT NULL DEFAULT (''), Txt09 nvarchar(20) NOT NULL DEFAULT (''), Txt10 nvarchar(20) NOT NULL DEFAULT ('') END", conn)

        Comm18.CommandType = CommandType.Text
        conn.Open()
        Comm18.ExecuteNonQuery()

        conn.Close()

        ' Status is not in the CREATE statement for DalbebexItem, so a new table gets it here.
        Dim Comm19 As New SqlCommand("IF NOT EXISTS (SELECT * FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (syscolumns.name = N'Status') AND (sysobjects.name = N'DalbebexItem')) BEGIN ALTER TABLE DalbebexItem ADD Status tinyint NOT NULL DEFAULT (0) END", conn)

        Comm19.CommandType = CommandType.Text
        conn.Open()
        Comm19.ExecuteNonQuery()

        conn.Close()

        Dim Comm20 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'DalbebexLog')) BEGIN CREATE TABLE DalbebexLog (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), Saat datetime NOT NULL default (getdate()), LogDesc nvarchar(400) NOT NULL DEFAULT (''), ScaleID int NOT NULL DEFAULT (0), [Type] tinyint NOT NULL DEFAULT (0), [Off] bit NOT NULL default (0)) END", conn)

        Comm20.CommandType = CommandType.Text
        conn.Open()
        Comm20.ExecuteNonQuery()

        conn.Close()

        Dim Comm21 As New SqlCommand("IF NOT EXISTS (SELECT name FROM sysobjects WHERE (name = N'UnSendItem')) BEGIN CREATE TABLE UnSendItem (ID bigint NOT NULL PRIMARY KEY CLUSTERED IDENTITY (1, 1), Saat datetime NOT NULL DEFAULT (getdate()), GoodID int NOT NULL DEFAULT (0), ScaleID int NOT NULL DEFAULT (0), Model tinyint NOT NULL DEFAULT (0), [Off] bit NOT NULL DEFAULT (0)) END", conn)

        Comm21.CommandType = CommandType.Text
        conn.Open()
        Comm21.ExecuteNonQuery()

        conn.Close()

        conn.Open()
        ' The view is looked up separately because CREATE VIEW must be the only statement in its
        ' batch, so it cannot sit inside an IF NOT EXISTS block the way the tables do.
        Dim Comm22 As New SqlCommand("SELECT name FROM sysobjects WHERE (name = N'ViewSale')", conn)


        Dim dr As SqlDataReader = Comm22.ExecuteReader()
        dr.Read()

        ' VB converts True to -1, so negating HasRows gives 1 when a row was found and 0 when none
        ' was. For example, an existing view gives -(-1) = 1, which is not 0, so the Else branch
        ' runs and the view is not created again.
        If -dr.HasRows = 0 Then
            conn.Close()
            ' The view lists the DalbebexSale columns except ClientKey and returns only rows whose
            ' [Off] is 0.
            Dim Comm41 As New SqlCommand("CREATE VIEW [dbo].[ViewSale] AS (SELECT ID, TotalBytes, Saat, ScaleDate, ScaleNo, RecieptNo, GoodID, PluDesc, Code, ItemCode, Amount, Price, RowPrice, FinalPrice, [Off] FROM dbo.DalbebexSale WHERE ([Off] = 0))", conn)
            Comm41.CommandType = CommandType.Text
            conn.Open()
            Comm41.ExecuteNonQuery()

            conn.Close()
        Else
            conn.Close()
        End If
        conn.Open()

        ' Read is called once, so only the first row returned is used. The query has no ORDER BY,
        ' so which row comes first is not fixed when there are several.
        Dim Comm0004 As New SqlCommand("SELECT * FROM FactSetting", conn)

        Dim dr0004 As SqlDataReader = Comm0004.ExecuteReader()
        dr0004.Read()
        If dr0004.HasRows Then
            ' An empty PcIP value falls back to the same fixed default address used when the table
            ' has no rows.
            If dr0004.Item("PcIP").ToString() = "" Then
                PcIp = "192.168.0.1"
            Else
                PcIp = dr0004.Item("PcIP").ToString()
            End If

            ' A bit column comes back as a Boolean, whose text "True" or "False" CBool turns back
            ' into a Boolean.
            RlsType = CBool(dr0004.Item("RlsType").ToString())

            AllItemS = CBool(dr0004.Item("AllItemS").ToString())

            conn.Close()

        Else
            PcIp = "192.168.0.1"

            ' RlsType is not assigned on this path, so it keeps its field initializer of True.
            AllItemS = True
            conn.Close()
        End If

        ' Only scales that are not switched off and whose Model is 0 or 1 are loaded.
        Dim sSQL1 As String = "SELECT MasterAddress, IpAddress, ReceptionPortRx, Model, ScaleGroup FROM DalbebexScale WHERE ([Off] = 0) AND (Model < 2)"

        ' BarCode is Code left-padded with zeros to 13 characters, or cut to its first 13. For
        ' example, "12345" becomes "0000000012345". DirectKey is Function + 1, so the default
        ' Function of -1 gives 0, and 0 is also used when no DalbebexItemScale row matches. Because
        ' of the LEFT JOIN, an item linked to several DalbebexItemScale rows appears once for each
        ' link.
        Dim sSQL2 As String = "SELECT * FROM (SELECT TOP 100 PERCENT DalbebexItem.PluDesc AS Code, CASE WHEN LEN(DalbebexItem.code) < 13 THEN SUBSTRING(N'0000000000000', 1, 13 - LEN(DalbebexItem.Code)) + DalbebexItem.Code ELSE SUBSTRING(DalbebexItem.Code, 1, 13) END AS BarCode, ISNULL(DalbebexItemScale.[Function] + 1, 0) AS DirectKey, DalbebexItem.Price, DalbebexItem.[Desc] AS Name, DalbebexItem.Units AS Type, DalbebexItem.Section, DalbebexItem.NewArrival, ISNULL(DalbebexItemScale.ScaleGroup, '') AS Cat FROM DalbebexItem LEFT OUTER JOIN DalbebexItemScale ON DalbebexItem.ID = DalbebexItemScale.ItemID WHERE (DalbebexItem.PluDesc > 0) AND (DalbebexItem.NewArrival = 1)) Query"

        ' This selects the same rows as sSQL1, but with Ex-prefixed aliases and SendPortTx added.
        ' GetScales decides which column names to read from the table name, so ExportScales must
        ' be filled from this aliased query.
        Dim sSQL3 As String = "SELECT MasterAddress AS ExMasterAddress, IpAddress AS ExIpAddress, ReceptionPortRx AS ExReceptionPortRx, SendPortTx AS ExSendPortTx, ScaleGroup, Model FROM DalbebexScale WHERE ([Off] = 0) AND (Model < 2)"
        Dim sSQL4 As String = "SELECT * FROM DalbebexSection"

        ' Each adapter opens the closed connection for its Fill and closes it again afterwards, so
        ' no explicit Open is needed here.
        Dim da1 As New System.Data.SqlClient.SqlDataAdapter(sSQL1, conn)
        ' In the Items table, the Code column holds DalbebexItem.PluDesc, while the item's own
        ' Code becomes BarCode. Cat is a tinyint, so the '' in ISNULL converts to 0 when no
        ' DalbebexItemScale row is linked.
        Dim da2 As New System.Data.SqlClient.SqlDataAdapter(sSQL2, conn)
        Dim da3 As New System.Data.SqlClient.SqlDataAdapter(sSQL3, conn)
        Dim da4 As New System.Data.SqlClient.SqlDataAdapter(sSQL4, conn)

        ' The table names given here are the keys that GetScales, GetRegisters, GetTextRegisters
        ' and GetSection rely on.
        da1.Fill(ds, "Scales")
        da2.Fill(ds, "Items")
        da3.Fill(ds, "ExportScales")
        da4.Fill(ds, "Sections")

        exportContinuous = True
        ' StartExport runs only after all four tables are filled and the settings fields are set.
        StartExport()

    End Sub

    ''' <summary>
    ''' Converts a "Scales" or "ExportScales" table into DalbebexScale values. The table name decides
    ''' which column names are read. An empty table returns a zero-length array.
    ''' </summary>
    Private Function GetScales(ByVal dtScales As DataTable) As DalbebexScale()

        ' Any runtime error, such as a column missing from the row, is skipped and execution
        ' continues at the next statement. A failing row can therefore still add a scale built
        ' from values left over from earlier rows.
        On Error Resume Next
        Dim oScale As DalbebexScale
        ' With zero rows this declares oScales(-1), which is a zero-length array, and the loop
        ' never replaces it.
        Dim oScales(dtScales.Rows.Count - 1) As DalbebexScale
        Dim names As New ArrayList

        ' These variables live outside the loop, so they carry over between rows. An empty
        ' IpAddress or Model keeps the value from the previous row.
        Dim masAdd As Integer = 0
        Dim ipAddress As String = String.Empty
        ' Int32.TryParse writes 0 when parsing fails, so ReceptionPortRx is always overwritten.
        ' For example, a non-numeric value gives port 0, not 3000.
        Dim portRx As Integer = 3000
        Dim portTx As Integer = 3001
        Dim model As String = MODEL500RANGE
        Dim protocol As String = String.Empty
        Dim balanceId As String = String.Empty
        Dim receiveMasterPorts As Integer = 0
        Dim userList As String = String.Empty

        For Each dr As DataRow In dtScales.Rows
            ' Any table name other than "Scales" takes the Ex-prefixed branch.
            If (dtScales.TableName = "Scales") Then
                Int32.TryParse(Convert.ToString(dr("MasterAddress")), masAdd)
                If (Not String.IsNullOrEmpty(Convert.ToString(dr("IpAddress")))) Then
                    ipAddress = Convert.ToString(dr("IpAddress"))
                End If
                Int32.TryParse(Convert.ToString(dr("ReceptionPortRx")), portRx)
            Else
                ' For "Scales" rows portTx is never read and stays 3001.
                Int32.TryParse(Convert.ToString(dr("ExMasterAddress")), masAdd)
                If (Not String.IsNullOrEmpty(Convert.ToString(dr("ExIpAddress")))) Then
                    ipAddress = Convert.ToString(dr("ExIpAddress"))
                End If
                Int32.TryParse(Convert.ToString(dr("ExReceptionPortRx")), portRx)
                Int32.TryParse(Convert.ToString(dr("ExSendPortTx")), portTx)
            End If

            ' Both queries select Model.
            If (Not String.IsNullOrEmpty(Convert.ToString(dr("Model")))) Then
                If (Convert.ToString(dr("Model")) = "0") Then
                    model = MODEL500RANGE
                Else
                    model = MODELLSERIES
                End If
            End If

            ' protocol, balanceId and userList stay empty and receiveMasterPorts stays 0 for every
            ' scale.
            oScale = New DalbebexScale(masAdd, ipAddress, portTx, portRx, model, protocol,
                                    balanceId, receiveMasterPorts, userList)
            names.Add(oScale)

            ' The array is rebuilt from the ArrayList on each pass. Only its value after the last
            ' row matters, and by then it holds one scale per row.
            oScales = names.ToArray(GetType(DalbebexScale))
        Next

        Return oScales

    End Function

    ''' <summary>
    ''' Builds one AGM record per row of the Items table by joining fixed-width pieces, each padded
    ''' with leading zeros to its width. Any exception is caught and thrown again, with its stack
    ''' trace now starting in this method.
    ''' </summary>
    Private Function GetRegisters() As DalbebexRegister()
        Try


            Dim Tp As String = "0"
            Dim Price As String = "00000000"
            Dim oRegister As DalbebexRegister
            ' This pre-sized array is replaced by the ArrayList copy inside the loop, so with no
            ' rows the zero-length array is returned.
            Dim oRegisters(ds.Tables("Items").Rows.Count - 1) As DalbebexRegister
            Dim names As New ArrayList

            Dim ItemStr As String = String.Empty

            Dim ExpireStr As String = String.Empty
            Dim TareStr As String = String.Empty
            For Each dr As DataRow In ds.Tables("Items").Rows
                Tp = Convert.ToString(dr("Type"))
                ' The price is padded on the left to 8 characters. For example, 1250 gives
                ' "00001250". A fractional price keeps its decimal point, so 12.5 gives
                ' "000012.5". Text longer than 8 characters gives Mid a negative length, which
                ' raises an ArgumentException.
                Price = Mid("00000000", 1, 8 - Len(dr("Price").ToString())) & dr("Price").ToString()

                ' The expiry value is padded to 6 characters and the tare to 5, in the same way as
                ' the price.
                ExpireStr = Mid("000000", 1, 6 - Len(dr("ExpireDate").ToString())) & dr("ExpireDate").ToString()
                TareStr = Mid("00000", 1, 5 - Len(dr("TARE").ToString())) & dr("TARE").ToString()

                ' The fields are: a code of 6 characters, a direct key of 3, the last 7 price
                ' digits, and a name of 40 characters split into two 20-character halves
                ' (characters 1 to 20 and 21 to 40) by WriteInput. TIMEOUT (20) is used as that
                ' half width. The section is padded to 4 characters, for example 5 gives "0005".
                ' The 13-character barcode follows, and the first price digit sits near the end.
                ' For example, "00001250" puts "0001250" in the price field and "0" in the late
                ' field.
                ItemStr = "AGM" & Mid("000000", 1, 6 - Len(dr("Code").ToString())) & dr("Code").ToString() & Mid("000", 1, 3 - Len(dr("DirectKey").ToString())) & dr("DirectKey").ToString & Mid(Price, 2) & WriteInput(Mid(Convert.ToString(dr("Name")) & Space(TIMEOUT), 1, TIMEOUT) & Mid(Mid(Convert.ToString(dr("Name")), TIMEOUT + 1, TIMEOUT) & Space(TIMEOUT), 1, TIMEOUT)) & Tp & Mid("000", 1, 4 - Len(dr("Section").ToString())) & dr("Section").ToString() & "000" & Tp & "000000000" & ExpireStr & "000000" & TareStr & Mid("0000000000000", 1, 13 - Len(dr("BarCode").ToString())) & Convert.ToString(dr("BarCode")) & "000000" & Mid(Price, 1, 1) & "00000000000000"
                oRegister = New DalbebexRegister(ItemStr, 0)
                names.Add(oRegister)

                ' As in GetScales, only the copy made after the last row matters.
                oRegisters = names.ToArray(GetType(DalbebexRegister))
            Next
            Return oRegisters
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds three text records per row of the Items table: AT1 holds Txt01 to Txt04, AT2 Txt05
    ''' to Txt08 and AT3 Txt09 and Txt10, each after the 6-character code. Every text is padded
    ''' with spaces to its column width, 20 or 36 for Txt08.
    ''' </summary>
    Private Function GetTextRegisters() As DalbebexRegister()
        ' There are three records per row, so the result has three times as many elements as the
        ' Items table has rows. They come in the order AT1, AT2, AT3 for each row.
        Dim names As New ArrayList
        Dim Code As String = String.Empty
        ' The same ten-element array is reused for every row, and each entry is overwritten before
        ' it is read.
        Dim Texts(9) As String
        For Each dr As DataRow In ds.Tables("Items").Rows
            ' Code is the PluDesc alias from the Items query, padded to 6 digits. For example, 42
            ' gives "000042". A value longer than six characters gives Mid a negative length and
            ' raises an ArgumentException.
            Code = Mid("000000", 1, 6 - Len(dr("Code").ToString())) & dr("Code").ToString()
            For wIndex As Integer = 0 To 9
                ' The column name is built from the index, so wIndex 7 reads "Txt08" and takes
                ' width 36. Appending 36 spaces before cutting gives a short text its padding, and
                ' a text longer than its width is cut to that width before WriteInput receives it.
                Texts(wIndex) = WriteInput(Mid(Convert.ToString(dr("Txt" & (wIndex + 1).ToString("00"))) & Space(36), 1, If(wIndex = 7, 36, 20)))
            Next
            names.Add(New DalbebexRegister("AT1" & Code & Texts(0) & Texts(1) & Texts(2) & Texts(3), 0))
            names.Add(New DalbebexRegister("AT2" & Code & Texts(4) & Texts(5) & Texts(6) & Texts(7), 0))
            names.Add(New DalbebexRegister("AT3" & Code & Texts(8) & Texts(9), 0))
        Next
        Return names.ToArray(GetType(DalbebexRegister))
    End Function

    ''' <summary>
    ''' Builds one record per row of the Sections table: "AGS", the ID padded to 4 digits and the
    ''' description padded with spaces to 20 characters.
    ''' </summary>
    Private Function GetSection() As DalbebexRegister()
        Dim names As New ArrayList
        For Each dr As DataRow In ds.Tables("Sections").Rows
            ' The ID is a tinyint of at most 3 digits, so the 4-character padding always fits. For
            ' example, ID 7 with description "Meat" gives "AGS0007" followed by "Meat" padded with
            ' spaces to 20 characters. A longer description is cut to its first 20 characters.
            names.Add(New DalbebexRegister("AGS" & Mid("0000", 1, 4 - Len(dr("ID").ToString())) & dr("ID").ToString() & WriteInput(Mid(Convert.ToString(dr("Desc")) & Space(20), 1, 20)), 0))
        Next
        Return names.ToArray(GetType(DalbebexRegister))
    End Function

End Class
