Imports System.IO
Imports Newtonsoft.Json
Imports System.Diagnostics
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient

Namespace dbscaledll
Public Class scaledll

    Dim resultOutput As String
    Dim datafilelist As New List(Of String)
    Dim coding As New UTF8Encoding(False)
    Dim conn As SqlConnection
    Dim plulist As List(Of pludata)

    Public Class plus ''get json of list for sending to scale
        Public Property pludatalist As IList(Of pludata)
    End Class
    ''' <summary>
    ''' Represents PLU data from the database, the base data for the C++ program's table file
    ''' </summary>
    Public Class pludata
        Public Property id As Integer
        Public Property idgrp As Integer
        Public Property status As Integer
        Public Property wtunit As Integer
        Public Property slprc As Integer
        Public Property maxslprc As Integer
        Public Property lfmt As Integer
        Public Property f1f2 As String
        Public Property ubcd As Integer
        Public Property bcdfmt As Integer
        Public Property bcdflag As Integer
        Public Property tare As Integer
        Public Property ppk As Integer
        Public Property vday As Integer
        Public Property sldo As Integer
        Public Property slto As Integer
        Public Property pkdo As Integer
        Public Property pkto As Integer
        Public Property name As String
        Public Property ean As String
        Public Property itemcode As String
        Public Property addr As String
        Public Property brand As String
        Public Property desc As String
        Public Property descpre As String
        Public Property descsuf As String

    End Class


    ''' <summary>
    ''' Maps the query's columns to the C++ scale program's columns
    ''' </summary>
    Dim columnmap As Hashtable = New Hashtable From {
        {"PLUNO", "id"}, ''integer
        {"GRPNO", "idgrp"}, ''integer
        {"STATUS", "status"}, ''integer
        {"WTUNIT", "wtunit"}, ''integer
        {"SLPRC", "slprc"}, ''integer
        {"MAXSLPRC", "maxslprc"}, ''integer
        {"LFMT", "lfmt"}, ''integer
        {"F1F2", "f1f2"}, ''string
        {"BCDUFD", "ubcd"}, ''integer
        {"BCDFMT", "bcdfmt"}, ''integer
        {"BCDXFLAG", "bcdflag"}, ''integer
        {"TARE", "tare"}, ''integer
        {"PREPK", "ppk"}, ''integer
        {"VALIDDAY", "vday"}, ''integer
        {"SALEDAY", "sldo"}, ''integer
        {"SALETIME", "slto"}, ''integer
        {"PACKEDDAY", "pkdo"}, ''integer
        {"PACKEDTIME", "pkto"}, ''integer
        {"PLUNAME", "name"}, ''string
        {"EAN", "ean"}, ''string
        {"ITEMCODE", "itemcode"}, ''string
        {"PRODADD", "addr"}, ''string
        {"BRAND", "brand"}, ''string
        {"DESCRIP", "desc"}, ''string
        {"DESCPRE", "descpre"}, ''string
        {"DESCSUF", "descsuf"} ''string
    }

    ''' <summary>
    ''' Create db read Query on base data and return plulist based on pludata class
    ''' </summary>
    ''' <param name="connstring">db connection string</param>
    ''' <param name="Query">db query in which retrieve data Must have PLUNO as its first column</param>
    Public Function extractFromDB(connstring As String, Query As String) As String
        Dim tempQuery = "Select * from (" & Query & ") Query"

        Dim totalresult As String = "-1"

        plulist = New List(Of pludata)
        Dim cmdq As SqlCommand
        Dim drq As SqlDataReader

        Try


            ''Read Data
            conn = New SqlClient.SqlConnection(connstring)
            conn.Open()
            cmdq = New SqlCommand
            cmdq.Connection = conn
            cmdq.CommandType = CommandType.Text
            cmdq.CommandText = tempQuery
            drq = cmdq.ExecuteReader

            scaledllCount = 0

            If drq.HasRows Then

                While (drq.Read())

                    Dim id As String = drq("PLUNO").ToString()
                    Dim pludata As New pludata

                    For Each item As String In columnmap.Keys

                        Try
                            If item = "PLUNAME" Then
                                pludata.GetType().GetProperty(columnmap(item).ToString).SetValue(pludata, WriteInput2(drq(item)), Nothing)
                            Else

                                pludata.GetType().GetProperty(columnmap(item).ToString).SetValue(pludata, drq(item), Nothing)
                            End If

                        Catch ex As Exception

                        End Try

                    Next
                    plulist.Add(pludata)
                    scaledllCount += 1
                End While
                ''Convert full plulist in json and generate output batch file (writing it in hard disk)
                totalresult = generateBatchFile("{""plus"":" & JsonConvert.SerializeObject(plulist) & "}")

            End If
        Catch ex As Exception

            totalresult = generateBatchFile(ex.Message)

        End Try
        If conn IsNot Nothing Then conn.Close()


        Return totalresult
    End Function


    ''' <summary>
    ''' Create batch file,text file in which c++ exe read for transactions.
    ''' Create final output txn file (binary format).
    ''' </summary>
    ''' <param name="ip">IP Scale</param>
    ''' <param name="datafile">output file path in working directory</param>
    Public Function GetTransactions(ip As String, datafile As String, Optional ByVal transno As Integer = -1) As String

        Dim res As String = "ip " & ip & "#"
        Dim input As String = ""

        If transno = -1 Then
            input = res & "r txn -f " & datafile
        Else
            input = res & "r txn -f " & datafile & " -n " & transno.ToString
        End If

        Dim ris = RunCmd(driverexe, generateBatchFile(input))

        Return ReplyCode(ris)
    End Function


    ''' <summary>
    ''' Creates a batch file that asks the C++ program to send the given PLUs or a display message
    ''' </summary>
    ''' <param name="ip">IP Scale</param>
    ''' <param name="datafile">Input PLU file path in working directory</param>
    Public Function SendPlus(ip As String, datafile As String, Optional ByVal pluno As Integer = -1) As String

        Dim res As String = "ip " & ip & "#"
        Dim input As String = ""

        If pluno = -1 Then
            input = res & "w plu -f " & datafile
        Else
            input = res & "w plu -f " & datafile & " -n " & pluno.ToString
        End If


        Dim ris = RunCmd(driverexe, generateBatchFile(input))

        Return ReplyCode(ris)

    End Function

    ''' <summary>
    ''' Reads the driver's output: an error gives the code in the three characters after the last
    ''' "20", as "0x" and hex, and any other output gives "0x06".
    ''' </summary>
    Private Function ReplyCode(ris As String) As String
        If ris.Contains("error") AndAlso ris.Contains("20") Then
            Dim offset As Integer = ris.LastIndexOf("20")
            Dim code As Integer = 0
            Integer.TryParse(Mid(ris, offset + 3, 3), code)
            Return "0x" & code.ToString("X")
        Else
            Return "0x06"
        End If
    End Function

    Public Function getSinglePlu(ip As String, Optional ByVal pluno As Integer = -1) As String
        Dim filename As String = getFileName()
        Dim res = "ip " & ip & "#"
        Dim input As String
        If pluno <> -1 Then

            input = res & "r plu -f " & filename & " -n " & pluno.ToString

        Else

            input = res & "r plu -f " & filename

        End If

        RunCmd(driverexe, generateBatchFile(input))

        Return File.ReadAllText(myAssemblyPath & filename, coding)

    End Function

#Region "file generation"

    Private Function generateBatchFile(content As String) As String

        Dim filename As String = getFileName()
        Dim fs1 As New FileStream(myAssemblyPath & filename, FileMode.Create, FileAccess.Write)

        Dim sw As New StreamWriter(fs1, coding)

        For Each line As String In content.Split("#"c)

            sw.WriteLine(line)

        Next

        sw.Close()
        fs1.Close()

        Return filename

    End Function

    Private Function generateBatchFile(bytes As Byte()) As String

        Dim filename As String = getFileName()
        Dim fs1 As New FileStream(myAssemblyPath & filename, FileMode.Create, FileAccess.Write)

        Try
            fs1.Write(bytes, 0, bytes.Length)
        Catch ex As Exception

        End Try

        fs1.Close()

        Return filename

    End Function

    Private Function getFileName() As String
        Return "Temp\" & Guid.NewGuid.ToString


    End Function

#End Region


    Private Function RunCmd(cmdExe As String, cmdStr As String) As String
        Try
            Using myProcess As New Process()
                myProcess.StartInfo.FileName = "cmd.exe"
                myProcess.StartInfo.UseShellExecute = False
                myProcess.StartInfo.RedirectStandardInput = True
                myProcess.StartInfo.RedirectStandardOutput = True
                myProcess.StartInfo.RedirectStandardError = True
                myProcess.StartInfo.CreateNoWindow = True
                myProcess.Start()
                Dim driveExe As String = "CD """ & Mid(myAssemblyPath, 1, myAssemblyPath.Length - 1) & """ &" & cmdExe & " " & cmdStr & " &exit"
                myProcess.StandardInput.WriteLine(driveExe)
                myProcess.StandardInput.AutoFlush = True


                resultOutput = myProcess.StandardOutput.ReadToEnd()
                myProcess.WaitForExit()
                Return resultOutput
            End Using
        Catch ex As Exception
            resultOutput = ex.Message
            Throw
        End Try
    End Function


End Class
End Namespace
