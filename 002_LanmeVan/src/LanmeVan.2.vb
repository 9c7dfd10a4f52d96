Imports Saba_A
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

        On Error Resume Next

        Dim ret As String

        ret = System.Text.Encoding.Default.GetString(msgBytes)

        ' The code page comes from the current thread's culture, so the same bytes can decode
        ' differently on threads with different cultures.
        ret = System.Text.Encoding.GetEncoding(System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ANSICodePage).GetString(msgBytes)

        Return ret

    End Function

    Private Sub CloseThreads()

        On Error Resume Next

        Dim wIndex As Integer

        If Not oExportScaleThread Is Nothing Then

            For wIndex = 0 To oExportScaleThread.Length - 1
                ' Waits for each thread in array order, polling every 8 ms; empty slots are
                ' skipped.
                While oExportScaleThread(wIndex) IsNot Nothing AndAlso oExportScaleThread(wIndex).IsAlive
                    System.Threading.Thread.Sleep(8)
                End While
            Next

        End If

        ' Cleared only after every listed thread has stopped running.
        oExportScaleThread = Nothing

    End Sub


End Class
