Module modLetzterStichtag


    ''' <summary>
    ''' Returns the cutoff before datStichtag: 1 March or 1 September at 23:59:59. For example, 10
    ''' May 2024 gives 1 Sep 2023, 1 Oct 2024 gives 1 Mar 2024, and 1 Feb 2024 gives 1 Mar 2023.
    ''' </summary>
    Public Function GetLetzterStichtag(ByVal datStichtag As DateTime) As DateTime
        Dim strYear As String
        Dim datLetzter311223 As DateTime
        Dim datLetzter301223 As DateTime
        Dim datLetzterStichtag As DateTime

        ' Invariant format info keeps the year Gregorian whatever the thread culture is.
        strYear = datStichtag.ToString("yyyy", New System.Globalization.DateTimeFormatInfo())
        datLetzter311223 = DateTime.ParseExact(strYear & "0301235959", "yyyyMMddHHmmss", New System.Globalization.DateTimeFormatInfo())
        datLetzter301223 = DateTime.ParseExact(strYear & "0901235959", "yyyyMMddHHmmss", New System.Globalization.DateTimeFormatInfo())

        ' Comparisons are strict, so a date exactly at a boundary falls to the next branch.
        If datStichtag < datLetzter311223 Then
            datLetzterStichtag = DateAdd(DateInterval.Year, -1, datLetzter311223)
         ElseIf datStichtag < datLetzter301223 Then
            datLetzterStichtag = DateAdd(DateInterval.Year, -1, datLetzter301223)
        Else
            datLetzterStichtag = datLetzter311223
        End If

        GetLetzterStichtag = datLetzterStichtag
    End Function
End Module
