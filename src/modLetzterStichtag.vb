''' <summary>
''' Returns the half-yearly cutoff, 1 March or 1 September at 23:59:59, that comes before the latest
''' cutoff the given date has reached.
''' </summary>
Module modLetzterStichtag


    Public Function GetLetzterStichtag(ByVal datStichtag As DateTime) As DateTime
        Dim strYear As String
        Dim datStichtagMaerz As DateTime
        Dim datStichtagSeptember As DateTime
        Dim datLetzterStichtag As DateTime

        strYear = datStichtag.ToString("yyyy", New System.Globalization.DateTimeFormatInfo())
        datStichtagMaerz = DateTime.ParseExact(strYear & "0301235959", "yyyyMMddHHmmss", New System.Globalization.DateTimeFormatInfo())
        datStichtagSeptember = DateTime.ParseExact(strYear & "0901235959", "yyyyMMddHHmmss", New System.Globalization.DateTimeFormatInfo())

        ' For example, 15 June 2024 is past the March cutoff, so the result is 1 September 2023.
        ' Any date from 1 September on gets the same year's March cutoff.
        If datStichtag < datStichtagMaerz Then
            datLetzterStichtag = DateAdd(DateInterval.Year, -1, datStichtagMaerz)
         ElseIf datStichtag < datStichtagSeptember Then
            datLetzterStichtag = DateAdd(DateInterval.Year, -1, datStichtagSeptember)
        Else
            datLetzterStichtag = datStichtagMaerz
        End If

        GetLetzterStichtag = datLetzterStichtag
    End Function
End Module
