Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Model 2 through the real SolnoVio library. Each test's scale is a listener on port 2000 of a
''' loopback address of its own.
''' </summary>
Public Class Model2Tests
    Inherits ServiceTest

    ''' <summary>Answers every frame of one session and returns the frames.</summary>
    Private Shared Function Listen(ByVal Ip As String) As Task(Of List(Of Byte()))
        ' The listener is started before the task is returned, so port 2000 is already open when
        ' the following Tick connects; Listen must therefore be called before Tick.
        Dim Listener As New TcpListener(IPAddress.Parse(Ip), 2000)
        Listener.Start()
        Return Task.Run(Function()
                            Dim Frames As New List(Of Byte())
                            Using Client As Socket = Listener.AcceptSocket()
                                ' If the sender stays silent for 30 seconds, the read throws a
                                ' SocketException, which the Catch swallows so that the frames
                                ' read so far are still returned.
                                Client.ReceiveTimeout = 30000
                                Dim Buffer(65535) As Byte
                                Try
                                    ' Each Receive result is stored as one frame and answered with
                                    ' the single byte 6 before the next read, and a zero-byte
                                    ' read, when the sender closes, ends the loop.
                                    Dim Read As Integer = Client.Receive(Buffer)
                                    While Read > 0
                                        Frames.Add(Buffer.Take(Read).ToArray())
                                        Client.Send(New Byte() {6})
                                        Read = Client.Receive(Buffer)
                                    End While
                                Catch ex As SocketException
                                End Try
                            End Using
                            Listener.Stop()
                            Return Frames
                        End Function)
    End Function

    ''' <summary>
    ''' Every row gets Section 5 and NewArrival 1, which flags it for the next send; Code is a fixed
    ''' prefix followed by PluDesc, so 12 gives "62600000012".
    ''' </summary>
    Private Sub AddItem(ByVal PluDesc As Integer, ByVal Name As String, ByVal Price As Double, ByVal Units As Integer, ByVal Status As Integer)
        Exec("INSERT INTO DalbebexItem (PluDesc, Code, ItemCode, [Desc], Section, Units, Status, Price, NewArrival) VALUES (@p0, @p1, @p2, @p3, 5, @p4, @p5, @p6, 1)", PluDesc, "626000000" & PluDesc, "42", Name, Units, Status, Price)
    End Sub

    ''' <summary>
    ''' BitConverter joins upper-case byte pairs with dashes, so the bytes 0x12 and 0x50 give
    ''' "12-50".
    ''' </summary>
    Private Shared Function Hex(ByVal Bytes As IEnumerable(Of Byte)) As String
        Return BitConverter.ToString(Bytes.ToArray())
    End Function

    <Fact>
    Public Sub TickSendsItemsToAnActiveScale()
        Dim Service As TestService = StartWithScale("1", "127.0.0.3", 2, True, WithFolder:=False)
        AddItem(12, "سيب", 1250, 0, 0)
        AddItem(13, "Pear", 990, 1, 0)
        Dim Frames = Listen("127.0.0.3")
        Service.Tick("OnTimer")

        Dim Got As List(Of Byte()) = Frames.Result
        ' Two items give four frames: an 11-byte first frame, one frame per item and a closing
        ' frame of four zero bytes.
        Assert.Equal(4, Got.Count)
        Assert.Equal(11, Got(0).Length)
        Assert.Equal(New Byte() {0, 0, 0, 0}, Got(3))
        ' Only this first item frame has 6 bytes ahead of its record, so the record starts at
        ' offset 6 here.
        Dim First() As Byte = Got(1).Skip(6).ToArray()
        ' Numbers are packed as decimal digits, two per byte, so PLUNO 12 reads 00-00-00-12 and
        ' the price 1250 reads 00-00-00-12-50.
        Assert.Equal("00-00-00-12", Hex(First.Take(4)))
        ' After PLUNO, size, GRPNO, TXNO, the 13-digit BLCNO, STATUS and WTUNIT comes the price.
        Assert.Equal("00-00-00-12-50", Hex(First.Skip(33).Take(5)))
        ' The expected string is not the inserted name, so the send rewrites the text before it
        ' writes a 01 byte, the length byte and the UTF-8 bytes.
        Dim Name() As Byte = Encoding.UTF8.GetBytes("سیب")
        Assert.Contains("01-" & Hex({CByte(Name.Length)}) & "-" & Hex(Name), Hex(First))

        Assert.Equal("OK", Scalar("SELECT SendResult FROM DalbebexScale"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexLog WHERE (ScaleID = @p0) AND (Type = 1)", ScaleID("127.0.0.3")))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)"))
    End Sub

    <Fact>
    Public Sub InactiveScaleGetsTheQueueOnceActive()
        ' Because the scale is inactive, the first tick only queues both items as model 2 rows in
        ' UnSendItem.
        Dim Service As TestService = StartWithScale("2", "127.0.0.11", 2, False, WithFolder:=False)
        AddItem(12, "Apple", 1250, 0, 0)
        ' The resend keeps the first pass's price ceiling.
        AddItem(13, "Melon", 50000000, 0, 0)
        Service.Tick("OnTimer")
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM UnSendItem WHERE (Model = 2) AND ([Off] = 0)"))

        Exec("UPDATE DalbebexScale SET Active = 1")
        Dim Frames = Listen("127.0.0.11")
        ' After the scale becomes active, the next tick sends the queue in one four-frame session
        ' and marks every queued row Off.
        Service.Tick("OnTimer")
        Assert.Equal(4, Frames.Result.Count)
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM UnSendItem WHERE ([Off] = 0)"))
    End Sub

    <Fact>
    Public Sub SilentScaleKeepsTheItemsFlagged()
        Dim Service As TestService = StartWithScale("3", "127.0.0.12", 2, True, WithFolder:=False)
        AddItem(12, "Apple", 1250, 0, 0)
        ' Nothing listens at this address, so the send fails, the item stays flagged and
        ' SendResult stays empty.
        Service.Tick("OnTimer")
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)"))
        Assert.Equal("", Scalar("SELECT SendResult FROM DalbebexScale"))
    End Sub

    <Fact>
    Public Sub FailedModel0ScaleKeepsTheItemsFlaggedAfterAModel2Send()
        Dim Service As TestService = StartWithScale("5", "127.0.0.14", 2, True, WithFolder:=False)
        AddScale("6", "127.0.1.14", 0, True)
        AddItem(12, "Apple", 1250, 0, 0)
        Dim Frames = Listen("127.0.0.14")
        Service.Tick("OnTimer")
        ' Three frames carry the one item, but the item stays flagged because the model 0 scale
        ' did not take it.
        Assert.Equal(3, Frames.Result.Count)
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DalbebexItem WHERE (NewArrival = 1)"))
    End Sub

    <Fact>
    Public Sub StatusComesFromStatusOrUnits()
        Dim Service As TestService = StartWithScale("4", "127.0.0.13", 2, True, WithFolder:=False)
        ' With Status 0, Units 0 gives 7C and Units 1 gives 7D; a nonzero Status, here 7, is sent
        ' as it is.
        AddItem(12, "A", 100, 0, 0)
        AddItem(13, "B", 100, 1, 0)
        AddItem(14, "C", 100, 1, 7)
        Dim Frames = Listen("127.0.0.13")
        Service.Tick("OnTimer")
        Dim Got As List(Of Byte()) = Frames.Result
        ' STATUS follows PLUNO, size, GRPNO, TXNO and the 13-digit BLCNO.
        Assert.Equal("7C-00-00-00", Hex(Got(1).Skip(6 + 28).Take(4)))
        ' Later item frames have no 6-byte lead, so their STATUS sits at offset 28.
        Assert.Equal("7D-00-00-00", Hex(Got(2).Skip(28).Take(4)))
        Assert.Equal("07-00-00-00", Hex(Got(3).Skip(28).Take(4)))
    End Sub
End Class
