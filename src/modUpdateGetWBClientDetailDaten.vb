' Flags locally held production dictionaries when the number of their detail rows in the
' dictionary database no longer matches the counts stored on the dictionary row.
' GetUpdateWBClientDetailDaten opens one connection to the dictionary data into a module field,
' runs GetAppWBArtikelDetail over the caller's staWoerterbuchProduktion table, and closes the
' connection again. For each row, GetWoerterbuchProduktionCount counts the matching rows in the
' content and link tables and reports whether either count differs. The table must already carry
' the Boolean columns upAenderung, upDownload and upDelete.
Imports System.Data.OleDb

Module modUpdateGetWBClientDetailDaten

    Private myConnWBData As OleDbConnection
    Private dsUpdate As DataSet

    ''' <summary>
    ''' Returns False only when the connection cannot be opened. bolAenderungen is only ever set to
    ''' True here and never reset, so a True from earlier steps survives.
    ''' </summary>
    Public Function GetUpdateWBClientDetailDaten(ByRef dsClientDaten As DataSet, ByRef bolAenderungen As Boolean) As Boolean

        GetUpdateWBClientDetailDaten = False

        '----------------------------------------------------------------
        Try
            myConnWBData = New System.Data.OleDb.OleDbConnection(strConnectionWBRead)
            myConnWBData.Open()
        Catch ex As Exception
            myConnWBData.Dispose()
            Exit Function
        End Try
        '----------------------------------------------------------------
        dsUpdate = dsClientDaten
        '----------------------------------------------------------------
        GetAppWBArtikelDetail(dsClientDaten, bolAenderungen)
        '----------------------------------------------------------------
        myConnWBData.Close()
        myConnWBData.Dispose()

        GetUpdateWBClientDetailDaten = True

    End Function

    Private Sub GetAppWBArtikelDetail(ByRef dsClientDaten As DataSet, ByRef bolAenderungen As Boolean)

        ' The filter treats NULL flags like False. Rows already flagged as changed or deleted by
        ' an earlier comparison are therefore skipped and not checked again.
        For Each drWoerterbuchProduktion As DataRow In dsClientDaten.Tables("staWoerterbuchProduktion").Select("(upAenderung = False OR upAenderung IS NULL) AND (upDelete = False OR upDelete IS NULL)", "")
            Dim strIDWoerterbuchProduktion As String
            Dim lngCountBegriffe As Long = 0
            Dim lngCountLink As Long = 0
            Dim bolFound As Boolean

            strIDWoerterbuchProduktion = ""
            lngCountBegriffe = 0
            lngCountLink = 0

            bolFound = False

            If Not IsDBNull(drWoerterbuchProduktion("IDWoerterbuchProduktion")) Then strIDWoerterbuchProduktion = drWoerterbuchProduktion("IDWoerterbuchProduktion")
            ' A NULL stored count is taken as 0. For example, a row with CountBegriffe NULL whose
            ' content table holds 3 rows is reported as changed, while one with no content rows is
            ' not.
            If Not IsDBNull(drWoerterbuchProduktion("CountBegriffe")) Then lngCountBegriffe = drWoerterbuchProduktion("CountBegriffe")
            If Not IsDBNull(drWoerterbuchProduktion("CountLink")) Then lngCountLink = drWoerterbuchProduktion("CountLink")
            GetWoerterbuchProduktionCount(strIDWoerterbuchProduktion, lngCountBegriffe, lngCountLink, bolFound)

            ' A mismatch sets both the change flag and the download flag, so the caller treats the
            ' dictionary as needing its details transferred.
            If bolFound Then
                drWoerterbuchProduktion("upAenderung") = True
                drWoerterbuchProduktion("upDownload") = True
                bolAenderungen = True
            End If

        Next

    End Sub

    ''' <summary>
    ''' Resets the flag first, then sets it if either count differs; both queries always run.
    ''' Example: stored counts of 10 and 2, against 10 content rows and 3 link rows, give True.
    ''' </summary>
    Private Sub GetWoerterbuchProduktionCount(ByVal strIDWoerterbuchProduktion As String, ByVal intAnzahlInhalt As Long, ByVal intAnzahlLinks As Long, ByRef bolAktAenderung As Boolean)

        Dim strSQL As String

        bolAktAenderung = False
        '-----------------------------------------------------------------------------
        Dim cmdData As OleDbCommand
        Dim dadData As OleDbDataAdapter

        Dim dtWBDetailInhalt As New DataTable
        Dim dtWBDetailLinks As New DataTable

        ' Only the ID column is selected because only the number of rows returned is used.
        strSQL = "SELECT IDWoerterbuchProduktionInhalt"
        strSQL &= " FROM staWoerterbuchProduktionInhalt"
        strSQL &= " WHERE IDWoerterbuchProduktion = ?"

        cmdData = New OleDb.OleDbCommand(strSQL, myConnWBData)
        cmdData.Parameters.AddWithValue("@IDWoerterbuchProduktion", strIDWoerterbuchProduktion)

        Try
            dadData = New OleDb.OleDbDataAdapter(cmdData)
            dadData.Fill(dtWBDetailInhalt)
        Catch ex As Exception
        Finally
            dadData.Dispose()
            cmdData.Dispose()
        End Try

        ' If the query failed, the table stays empty and Rows.Count is 0, so any stored count
        ' other than 0 reads as a change.
        If dtWBDetailInhalt.Rows.Count <> intAnzahlInhalt Then bolAktAenderung = True
        dtWBDetailInhalt.Dispose()

        strSQL = "SELECT IDWoerterbuchProduktionLinks"
        strSQL &= " FROM staWoerterbuchProduktionLinks"
        strSQL &= " WHERE IDWoerterbuchProduktion = ?"

        cmdData = New OleDb.OleDbCommand(strSQL, myConnWBData)
        cmdData.Parameters.AddWithValue("@IDWoerterbuchProduktion", strIDWoerterbuchProduktion)

        Try
            dadData = New OleDb.OleDbDataAdapter(cmdData)
            dadData.Fill(dtWBDetailLinks)

        Catch ex As Exception
        Finally
            dadData.Dispose()
            cmdData.Dispose()
        End Try

        If dtWBDetailLinks.Rows.Count <> intAnzahlLinks Then bolAktAenderung = True
        dtWBDetailLinks.Dispose()

    End Sub

End Module
