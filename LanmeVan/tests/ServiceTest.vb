Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service as the tests drive it: its own OnStart, OnStop and timer handlers. The timers
''' that OnStart and the handlers arm are stopped, so that only a test's own call runs a tick.
''' </summary>
Public Class TestService
    Inherits Global.LanmeVan.LanmeVan

    Private Shared ReadOnly Members As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Sub Start(ByVal Licensed As Boolean)
        OnStart(Nothing)
        HoldTimers()
        SetField("ISLicenced", Licensed)
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub

    ''' <summary>Runs one tick and returns the names of the timers it left armed.</summary>
    Public Function Tick(ByVal Handler As String) As List(Of String)
        GetType(Global.LanmeVan.LanmeVan).GetMethod(Handler, Members).Invoke(Me, New Object() {Nothing, Nothing})
        Return HoldTimers()
    End Function

    Private Function HoldTimers() As List(Of String)
        Dim Armed As New List(Of String)
        For Each Name As String In {"ATimer", "ATimer2", "ATimer3"}
            Dim Timer As System.Timers.Timer = Field(Name)
            If Timer.Enabled Then Armed.Add(Name)
            Timer.Stop()
        Next
        Return Armed
    End Function

    Public Function Field(ByVal Name As String) As Object
        Return GetType(Global.LanmeVan.LanmeVan).GetField(Name, Members).GetValue(Me)
    End Function

    Public Sub SetField(ByVal Name As String, ByVal Value As Object)
        GetType(Global.LanmeVan.LanmeVan).GetField(Name, Members).SetValue(Me, Value)
    End Sub
End Class

''' <summary>
''' Each test starts on an empty database and stops every service it started.
''' </summary>
Public MustInherit Class ServiceTest
    Implements IDisposable

    Private ReadOnly Services As New List(Of TestService)

    Protected Sub New()
        Db.Reset()
    End Sub

    Protected Function StartService(Optional ByVal Licensed As Boolean = False) As TestService
        Dim Service As New TestService
        Services.Add(Service)
        Service.Start(Licensed)
        Return Service
    End Function

    ''' <summary>A licensed service and one scale, with a stand-in folder unless WithFolder is False.</summary>
    Protected Function StartWithScale(ByVal Master As String, ByVal Ip As String, ByVal Model As Integer, ByVal Active As Boolean, Optional ByVal WithFolder As Boolean = True) As TestService
        Dim Service As TestService = StartService(Licensed:=True)
        If WithFolder Then Folder(Ip)
        AddScale(Master, Ip, Model, Active)
        Return Service
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Service As TestService In Services
            Service.StopService()
        Next
    End Sub
End Class

''' <summary>
''' SQL against the service's database, through Server.ini. Values go in as @p0, @p1 ...
''' </summary>
Public Module Db
    Public ReadOnly ConStr As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Server.ini"))

    Private Function Command(ByVal Con As SqlConnection, ByVal Sql As String, ByVal Values() As Object) As SqlCommand
        Dim Cmd As New SqlCommand(Sql, Con)
        For Index As Integer = 0 To Values.Length - 1
            Cmd.Parameters.AddWithValue("@p" & Index, Values(Index))
        Next
        Return Cmd
    End Function

    Public Sub Exec(ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using Con As New SqlConnection(ConStr)
            Con.Open()
            Command(Con, Sql, Values).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Table(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
        Dim Result As New DataTable
        Using Con As New SqlConnection(ConStr)
            Call New SqlDataAdapter(Command(Con, Sql, Values)).Fill(Result)
        End Using
        Return Result
    End Function

    Public Function Scalar(ByVal Sql As String, ByVal ParamArray Values() As Object) As Object
        Dim Result As DataTable = Table(Sql, Values)
        Return If(Result.Rows.Count = 0, Nothing, Result.Rows(0)(0))
    End Function

    Public Function Names(ByVal Sql As String, ByVal ParamArray Values() As Object) As List(Of String)
        Return Table(Sql, Values).Rows.Cast(Of DataRow).Select(Function(Row) Row(0).ToString()).ToList()
    End Function

    Public Function Columns(ByVal TableName As String) As List(Of String)
        Return Names("SELECT syscolumns.name FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE (sysobjects.name = @p0)", TableName)
    End Function

    ''' <summary>Drops the view and every table.</summary>
    Public Sub Reset()
        Exec("IF EXISTS (SELECT name FROM sysobjects WHERE (name = N'ViewSale')) DROP VIEW ViewSale")
        For Each Name As String In Names("SELECT name FROM sysobjects")
            Exec("DROP TABLE [" & Name & "]")
        Next
    End Sub
End Module

''' <summary>
''' The scales' stand-ins: a scale is a folder named by its IP address under SCALES_DIR.
''' </summary>
Public Module Scales
    Public Function Folder(ByVal Ip As String) As String
        Dim Path As String = IO.Path.Combine(Environment.GetEnvironmentVariable("SCALES_DIR"), Ip)
        If IO.Directory.Exists(Path) Then IO.Directory.Delete(Path, True)
        IO.Directory.CreateDirectory(Path)
        Return Path
    End Function

    Public Function Registers(ByVal Ip As String) As String()
        Dim Path As String = IO.Path.Combine(Environment.GetEnvironmentVariable("SCALES_DIR"), Ip, "registers.txt")
        Return If(IO.File.Exists(Path), IO.File.ReadAllLines(Path), New String() {})
    End Function

    Public Sub AddScale(ByVal Master As String, ByVal Ip As String, ByVal Model As Integer, ByVal Active As Boolean)
        Exec("INSERT INTO DalbebexScale (MasterAddress, IpAddress, Model, Active) VALUES (@p0, @p1, @p2, @p3)", Master, Ip, Model, Active)
    End Sub

    Public Function ScaleID(ByVal Ip As String) As Integer
        Return Scalar("SELECT ID FROM DalbebexScale WHERE (IpAddress = @p0)", Ip)
    End Function
End Module
