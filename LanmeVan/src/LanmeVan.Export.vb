' Reads sale registers from each export scale on its own background thread and inserts each one as
' text into the DalbebexSale table. StartExport starts one ExportScale loop per row of the
' ExportScales table, and CloseThreads waits for those loops to end, which happens only once
' exportContinuous is false.
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading.Thread
Imports System.Data

Partial Public Class LanmeVan
    Inherits System.ServiceProcess.ServiceBase

    '-------------------------------------------------------------------------------------------------------
    Private Function ConvertByteArrayToString(ByVal msgBytes() As Byte) As String

        ' If decoding fails, ret stays Nothing; the TrimEnd call in ExportScale then throws, and
        ' its Catch handles that.
        On Error Resume Next

        Dim ret As String

        ' The bytes are decoded with the ANSI code page of the current thread's culture, so the
        ' same register can yield different text under another culture.
        ret = System.Text.Encoding.GetEncoding(System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ANSICodePage).GetString(msgBytes)

        Return ret

    End Function

    ''' <summary>
    ''' Starts one thread per export scale. Each thread waits for the scale's registers while
    ''' exportContinuous is set and stores every one in DalbebexSale.
    ''' </summary>
    Private Sub StartExport()
        Dim ExportScales() As DalbebexScale = GetScales(ds.Tables("ExportScales"))
        ReDim oExportScaleThread(ExportScales.Length - 1)
        For wIndex As Integer = 0 To ExportScales.Length - 1
            ' Each pass declares a new local, so each lambda captures its own scale rather than a
            ' shared loop variable.
            Dim oScale As DalbebexScale = ExportScales(wIndex)
            oExportScaleThread(wIndex) = New Thread(Sub() ExportScale(oScale))
            ' Background threads do not keep the process alive on their own.
            oExportScaleThread(wIndex).IsBackground = True
            oExportScaleThread(wIndex).Start()
        Next
    End Sub

    Private Sub ExportScale(ByVal oScale As DalbebexScale)
        Dim serverHandle As Integer = 0
        ' The buffer holds 130 bytes (indices 0 to 129).
        Dim register(129) As Byte
        While exportContinuous
            Try
                If ReadRegister(serverHandle, register, oScale.IpAddress, oScale.txPort, PcIp, oScale.rxPort, TIMEOUT, pathLogs) > 0 Then
                    Using Con As New SqlConnection(ConStr)
                        Dim Cmd As New SqlCommand("INSERT INTO DalbebexSale (TotalBytes, ScaleNo) VALUES (@TotalBytes, @ScaleNo)", Con)
                        ' Trailing NUL characters from the unused part of the buffer are removed
                        ' before storing.
                        Cmd.Parameters.AddWithValue("@TotalBytes", ConvertByteArrayToString(register).TrimEnd(ChrW(0)))
                        Cmd.Parameters.AddWithValue("@ScaleNo", oScale.masterAddress)
                        Con.Open()
                        Cmd.ExecuteNonQuery()
                    End Using
                    ' The buffer is zeroed so that bytes from this read cannot end up in a shorter
                    ' later read.
                    Array.Clear(register, 0, register.Length)
                End If
            Catch ex As Exception
                ' A failed read or insert is tried again after a pause.
                Sleep(1000)
            End Try
        End While
    End Sub

    Private Sub CloseThreads()

        On Error Resume Next

        Dim wIndex As Integer

        If Not oExportScaleThread Is Nothing Then

            For wIndex = 0 To oExportScaleThread.Length - 1
                ' This polls every 8 ms until the thread has exited.
                While oExportScaleThread(wIndex) IsNot Nothing AndAlso oExportScaleThread(wIndex).IsAlive
                    System.Threading.Thread.Sleep(8)
                End While
            Next

        End If

        oExportScaleThread = Nothing

    End Sub


End Class
