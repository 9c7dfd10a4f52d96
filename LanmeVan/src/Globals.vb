Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Values and helpers that the service class and scaledll share. OnStart sets the paths, and
''' scaledll.extractFromDB counts the PLUs of its last call in scaledllCount.
''' </summary>
Public Module Globals

    Public myAssemblyPath As String = String.Empty
    Public driverexe As String = String.Empty
    Public scaledllCount As Integer = 0

    ''' <summary>
    ''' The key of the licence signature. Licenced.bin holds the signature of the volume serial.
    ''' </summary>
    Private ReadOnly LicenceKey As Byte() = Encoding.UTF8.GetBytes("LanmeVan.Licence.HV8")

    ''' <summary>
    ''' Turns a Gregorian year, month and day into the Persian date as yyyyMMdd.
    ''' </summary>
    Public Function ShamsiDate(ByVal Year As String, ByVal Month As String, ByVal Day As String) As String
        Dim Persian As New PersianCalendar
        Dim Gregorian As New DateTime(CInt(Year), CInt(Month), CInt(Day))
        Return Persian.GetYear(Gregorian).ToString("0000") & Persian.GetMonth(Gregorian).ToString("00") & Persian.GetDayOfMonth(Gregorian).ToString("00")
    End Function

    ''' <summary>
    ''' The HMAC-SHA256 of the text as hex.
    ''' </summary>
    Public Function CHMACSHA256Sign(ByVal Text As String) As String
        Using Hmac As New HMACSHA256(LicenceKey)
            Return BitConverter.ToString(Hmac.ComputeHash(Encoding.UTF8.GetBytes(Text))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Puts Persian Yeh and Keheh in place of Arabic Yeh and Kaf, one for one, so a fixed-width
    ''' field keeps its length.
    ''' </summary>
    Public Function WriteInput(ByVal Text As String) As String
        Return Text.Replace(ChrW(&H64A), ChrW(&H6CC)).Replace(ChrW(&H643), ChrW(&H6A9))
    End Function

    ''' <summary>
    ''' The same letters for the names and texts of models 2 and 3.
    ''' </summary>
    Public Function WriteInput2(ByVal Text As String) As String
        Return WriteInput(Text)
    End Function

End Module
