Imports System.IO
Imports Xunit

''' <summary>
''' Models 0 and 1 through the Dibalscop.dll stand-in. The scales go in after the start, so no
''' export thread waits on them, except in the sales test.
''' </summary>
Public Class Model01Tests
    Inherits ServiceTest

    ' 24 characters with an Arabic Yeh, which goes out as a Persian Yeh.
    Private Const AppleName As String = "سيب Golden apple Isfahan"

    ''' <summary>
    ''' Two items are flagged as new: the apple (PLU 12, section 5, price 1250, Txt01 and Txt08 set)
    ''' and the pear (PLU 13, section 2, price 990, with a 13-digit code and no texts). Only the
    ''' apple gets a DalbebexItemScale row (scale group 1, function 4).
    ''' </summary>
    Private Sub AddItems()
        Exec("INSERT INTO DalbebexItem (PluDesc, Code, [Desc], Section, Price, Txt01, Txt08, NewArrival) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1)", 12, "12345", AppleName, 5, 1250, "Fresh", "Keep cold")
        Exec("INSERT INTO DalbebexItem (PluDesc, Code, [Desc], Section, Price, NewArrival) VALUES (@p0, @p1, @p2, @p3, @p4, 1)", 13, "6260000000013", "Pear", 2, 990)
        Exec("INSERT INTO DalbebexItemScale (ItemID, ScaleGroup, [Function]) SELECT ID, @p0, @p1 FROM DalbebexItem WHERE (PluDesc = @p2)", 1, 4, 12)
    End Sub

    ''' <summary>A licensed service, one scale with a folder unless unreachable, the two items.</summary>
    Private Function Setup(ByVal Master As String, ByVal Model As Integer, ByVal Active As Boolean, Optional ByVal Reachable As Boolean = True) As TestService
        Dim Service As TestService = StartWithScale(Master, "127.0.1." & Master, Model, Active, Reachable)
        AddItems()
        Return Service
    End Function

    Private Function NewItems() As Integer
        Return Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)")
    End Function

    ''' <summary>
    ''' The apple record is fixed-width: section at 10 to 12, price at 13 to 19, and the
    ''' 24-character name split over two 20-wide fields at 20 and 40, so the second field holds 4
    ''' characters and 16 spaces.
    ''' </summary>
    <Fact>
    Public Sub TickSendsItemsAndTextsToAnActiveScale()
        Dim Service As TestService = Setup("1", 0, True)
        Service.Tick("OnTimer")

        Dim Lines() As String = Registers("127.0.1.1")
        Assert.Equal(2, Lines.Count(Function(Line) Line.StartsWith("AGM")))
        Dim Apple As String = Lines.Single(Function(Line) Line.StartsWith("AGM000012"))
        Dim Name As String = "سیب Golden apple Isfahan"
        Assert.Equal("005", Mid(Apple, 10, 3))
        Assert.Equal("0001250", Mid(Apple, 13, 7))
        Assert.Equal(Mid(Name, 1, 20), Mid(Apple, 20, 20))
        Assert.Equal(Mid(Name, 21) & Space(16), Mid(Apple, 40, 20))
        Assert.Equal("0005", Mid(Apple, 61, 4))
        ' The 5-digit code "12345" is left-padded with zeros to 13 digits.
        Assert.Equal("0000000012345", Mid(Apple, 95, 13))
        Assert.Equal("0", Mid(Apple, 114, 1))

        ' Text records: Txt01 to Txt04, Txt05 to Txt08 (Txt08 36 wide), Txt09 and Txt10.
        Assert.Equal("AT1000012Fresh" & Space(75), Lines.Single(Function(Line) Line.StartsWith("AT1")))
        Assert.Equal("AT2000012" & Space(60) & "Keep cold" & Space(27), Lines.Single(Function(Line) Line.StartsWith("AT2")))
        Assert.Equal("AT3000012" & Space(40), Lines.Single(Function(Line) Line.StartsWith("AT3")))

        ' A successful send sets SendResult to "OK", logs one type-1 entry for the scale and
        ' clears NewArrival on both items.
        Assert.Equal("OK", Scalar("SELECT SendResult FROM DalbebexScale"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexLog WHERE (ScaleID = @p0) AND (Type = 1)", ScaleID("127.0.1.1")))
        Assert.Equal(0, NewItems())
    End Sub

    <Fact>
    Public Sub SectionsReachAModel1Scale()
        Dim Service As TestService = Setup("2", 1, True)
        Exec("INSERT INTO DalbebexSection (ID, [Desc]) VALUES (@p0, @p1)", 5, "Fruit")
        Service.Tick("OnTimer")
        Assert.Contains("AGS0005Fruit" & Space(15), Registers("127.0.1.2"))
    End Sub

    <Fact>
    Public Sub InactiveScaleGetsTheQueueOnceActive()
        Dim Service As TestService = Setup("3", 0, False)
        Service.Tick("OnTimer")
        Assert.Empty(Registers("127.0.1.3"))
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM UnSendItem WHERE (Model = 0) AND ([Off] = 0)"))

        Exec("UPDATE DalbebexScale SET Active = 1")
        Service.Tick("OnTimer")
        Assert.Equal(2, Registers("127.0.1.3").Count(Function(Line) Line.StartsWith("AGM")))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM UnSendItem WHERE ([Off] = 0)"))
    End Sub

    <Fact>
    Public Sub UnreachableScaleKeepsTheItemsFlagged()
        Dim Service As TestService = Setup("4", 0, True, Reachable:=False)
        Service.Tick("OnTimer")
        Assert.StartsWith("Scales not reached", Scalar("SELECT SendResult FROM DalbebexScale"))
        Assert.Contains("ارسال نشد", Scalar("SELECT LogDesc FROM DalbebexLog WHERE (ScaleID = @p0)", ScaleID("127.0.1.4")))
        Assert.Equal(2, NewItems())
    End Sub

    <Fact>
    Public Sub RlsTypeFalseSendsATenthOfThePrice()
        StartService()
        Exec("INSERT INTO FactSetting (PcIP, RlsType, AllItemS) VALUES (@p0, 0, 1)", "127.0.0.1")
        Dim Service As TestService = Setup("5", 0, True)
        Service.Tick("OnTimer")
        Assert.Equal("0000125", Mid(Registers("127.0.1.5").Single(Function(Line) Line.StartsWith("AGM000012")), 13, 7))
    End Sub

    <Fact>
    Public Sub ExportThreadStoresASale()
        StartService()
        Dim Sales As String = Path.Combine(Folder("127.0.1.6"), "sales.txt")
        AddScale("6", "127.0.1.6", 0, True)
        Dim Service As TestService = StartService()
        File.WriteAllText(Sales, "0000120012500001250 sale one" & vbLf)
        ' The loop polls at most 100 times at 100 ms, so the test waits about ten seconds for the
        ' sale row.
        Dim Waited As Integer = 0
        While Scalar("SELECT COUNT(*) FROM DalbebexSale") = 0 AndAlso Waited < 100
            Threading.Thread.Sleep(100)
            Waited += 1
        End While
        Dim Sale As DataRow = Table("SELECT TotalBytes, ScaleNo FROM DalbebexSale").Rows(0)
        Assert.Equal("0000120012500001250 sale one", Sale("TotalBytes"))
        ' ScaleNo 6 matches the "6" passed to AddScale.
        Assert.Equal(CByte(6), Sale("ScaleNo"))
        ' The private thread array is read before StopService, so the test can check afterwards
        ' that the first export thread has ended.
        Dim Threads() As Threading.Thread = Service.Field("oExportScaleThread")
        Service.StopService()
        Assert.False(Threads(0).IsAlive)
    End Sub
End Class
