' Brings the local dictionary production tables into line with a dataset of changes sent by the
' server. WriteUpdateWBServerClient opens the connection and copies its arguments into module
' fields. It then calls WriteStruktur, which reads those fields and runs every insert, update and
' delete over that one connection. For new productions, and for changed ones flagged upDownload,
' the terms and links are fetched through aktRENBEDORService.UpdateWBDaten and replace the local
' content. Log lines collect newest first in strAktMeldung and are handed back to the caller at
' the end of the run.
Imports System.Data.OleDb
Module modUpdateWBServerClientSchreiben

#Region "Strukturen"

    Private Structure WriteClient
        Dim strIDIndex As String
        Dim strMeldung As String
    End Structure

#End Region

#Region "Variablen"

    ''' <summary>
    ''' Connection opened by WriteUpdateWBServerClient; every command and adapter in WriteStruktur
    ''' runs on it, so it must be open before WriteStruktur is called.
    ''' </summary>
    Dim myConnData As OleDbConnection

    ''' <summary>
    ''' Server dataset for the current run; WriteStruktur reads its staWoerterbuchProduktion table.
    ''' </summary>
    Dim dsUpdate As DataSet
    Dim aktRENBEDORService As RENBEDORService

    ''' <summary>
    ''' Identification values kept for the current run and passed unchanged to each UpdateWBDaten
    ''' call in WriteStruktur.
    ''' </summary>
    Dim strName As String
    Dim strOrt As String
    Dim strLizenzkey As String
    Dim strRegistrierkey As String
    Dim strFreischaltkey As String
    Dim strMachineID As String

    ''' <summary>
    ''' Log of the current run, cleared at the start of WriteUpdateWBServerClient and built up by
    ''' subMeldung.
    ''' </summary>
    Dim strAktMeldung As String

#End Region

#Region "Updates schreiben"

    ''' <summary>
    ''' Opens its own connection, writes the client update dataset into the local database and
    ''' prepends its log lines to strLocalMeldung. True when every production was written.
    ''' </summary>
    Public Function WriteUpdateWBServerClient(ByRef dsClientUPDaten As DataSet, ByRef strLocalMeldung As String, ByRef aktLocalRENBEDORService As RENBEDORService, ByVal strLocalMachineID As String, ByVal strLocalName As String, ByVal strLocalOrt As String, ByVal strLocalLizenzkey As String, ByVal strLocalRegistrierkey As String, ByVal strLocalFreischaltkey As String) As Boolean

        Try
            ' A new connection is built on each call from strConnectionWBWrite.
            myConnData = New OleDbConnection(strConnectionWBWrite)
            ' If the open fails, the function logs the error and returns False at once.
            myConnData.Open()
        Catch ex As Exception
            ' Releases the connection object that failed to open before leaving; the return value
            ' stays at its default of False.
            myConnData.Dispose()
            strLocalMeldung = Now & " Fehler Datenschreiben: " & ex.Message & vbCrLf & strLocalMeldung
            Exit Function
        End Try

        ' These module fields replace whatever an earlier call left in them, so WriteStruktur only
        ' ever sees the values of the current call.
        dsUpdate = dsClientUPDaten
        aktRENBEDORService = aktLocalRENBEDORService

        strName = strLocalName
        strOrt = strLocalOrt
        strLizenzkey = strLocalLizenzkey
        strRegistrierkey = strLocalRegistrierkey
        strFreischaltkey = strLocalFreischaltkey

        strMachineID = strLocalMachineID
        strAktMeldung = ""

        Try
            ' Any exception ends WriteStruktur at once. Productions after the failing one are
            ' skipped in this run, earlier ones stay written, and the error is logged.
            WriteStruktur()
            ' Reached only when WriteStruktur finishes without an exception; otherwise the result
            ' keeps its default of False.
            WriteUpdateWBServerClient = True

            myConnData.Close()
        Catch ex As Exception
            subMeldung("Fehler Datenschreiben: " & ex.Message)
        End Try

        myConnData.Close()
        myConnData.Dispose()

        ' The run's lines go in front of the caller's earlier log. If the log held "A" and this
        ' run logged "X" and then "Y", the result reads "Y", "X", "A", newest first.
        strLocalMeldung = strAktMeldung & strLocalMeldung

    End Function

    Private Sub subMeldung(ByVal strMeldung As String)
        ' Each line gets a timestamp and is placed in front of the existing text. Logging "X" and
        ' then "Y" gives "time Y" + CRLF + "time X" + CRLF.
        strAktMeldung = Now & " " & strMeldung & vbCrLf & strAktMeldung
    End Sub

#End Region

#Region "Strukturen"

    ''' <summary>
    ''' Walks every changed row of staWoerterbuchProduktion in dsUpdate and adds, deletes or
    ''' updates the local production according to its upNeu and upDelete flags.
    ''' </summary>
    Private Function WriteStruktur() As String

        Dim Objcmd As OleDbCommand
        Dim adapter As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim col As DataColumn
        Dim dtWriteData As New DataTable
        Dim rows() As DataRow
        Dim row As DataRow
        Dim rowServer As DataRow
        Dim rowAdd As DataRow
        Dim UDWBDaten As UpdateWebDetail
        Dim strSQL As String

        ' Only rows with upAenderung set to True are handled. If the dataset has no table by that
        ' name, Select is called on Nothing and throws; the exception reaches the caller's Catch.
        rows = dsUpdate.Tables("staWoerterbuchProduktion").Select("upAenderung = True")
        subMeldung("Wörterbuch Produktion wird überprüft")
        For Each row In rows
            ' upNeu is tested before upDelete, so a row with both flags is added, not deleted. A
            ' row with neither flag is treated as a change to an existing production.
            If row("upNeu") = True Then
                Try
                    ' The whole local header table is loaded. This gives dtWriteData the local
                    ' column set that the copy loop below walks.
                    strSQL = "SELECT IDWoerterbuchProduktion, Bezeichnung, Stichdatum, Aenderungsdatum, CountBegriffe, CountLink, nAktiv"
                    strSQL = strSQL & " FROM staWoerterbuchProduktion"
                    Objcmd = New OleDbCommand(strSQL, myConnData)
                    dtWriteData.Dispose()
                    dtWriteData = New DataTable
                    adapter = New OleDbDataAdapter(Objcmd)
                    adapter.Fill(dtWriteData)

                Catch ex As Exception
                Finally
                    adapter.Dispose()
                    Objcmd.Dispose()
                End Try
                ' The new row takes its value for each local column from the server row of the
                ' same name. The server row must have every local column; a missing name throws
                ' and ends the run.
                rowAdd = dtWriteData.NewRow
                rowAdd.BeginEdit()
                For Each col In dtWriteData.Columns
                    rowAdd(col.ColumnName) = row(col.ColumnName)
                Next
                rowAdd.EndEdit()
                dtWriteData.Rows.Add(rowAdd)
                strSQL = "SELECT IDWoerterbuchProduktion, Bezeichnung, Stichdatum, Aenderungsdatum, CountBegriffe, CountLink, nAktiv"
                strSQL = strSQL & " FROM staWoerterbuchProduktion"
                ' The command builder derives INSERT and UPDATE from this SELECT. It needs the key
                ' column in the select list to build the UPDATE.
                adapter = New OleDbDataAdapter(strSQL, myConnData)
                cb = New OleDbCommandBuilder(adapter)
                adapter.InsertCommand = cb.GetInsertCommand
                adapter.UpdateCommand = cb.GetUpdateCommand
                ' Rows filled from the database count as unchanged, so Update sends an INSERT only
                ' for the row added above.
                adapter.Update(dtWriteData)
                dtWriteData.AcceptChanges()

                cb.Dispose()
                adapter.Dispose()

                ' A non-empty strMeldung means the download did not deliver data. The production
                ' row is then kept without terms and links; the message is logged and the log
                ' still reports it as added.
                UDWBDaten = aktRENBEDORService.UpdateWBDaten(row("IDWoerterbuchProduktion"), Now, Now, strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey, False)
                If UDWBDaten.strMeldung <> "" Then
                    subMeldung("Wörterbuch Produktion " & row("Bezeichnung") & " Meldung: " & UDWBDaten.strMeldung)
                Else
                    ' Existing terms and links for this ID are removed first, so the copy below
                    ' does not add to rows that were left from earlier data.
                    strSQL = "DELETE FROM staWoerterbuchProduktionInhalt WHERE IDWoerterbuchProduktion = ?"
                    Objcmd = New OleDbCommand(strSQL, myConnData)
                    Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                    Objcmd.ExecuteNonQuery()
                    Objcmd.Dispose()
                    strSQL = "DELETE FROM staWoerterbuchProduktionLinks WHERE IDWoerterbuchProduktion = ?"
                    Objcmd = New OleDbCommand(strSQL, myConnData)
                    Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                    Objcmd.ExecuteNonQuery()
                    Objcmd.Dispose()

                    Try
                        ' This select is run only so that dtWriteData gets the column set of the
                        ' terms table; every row in it is then added from the server data.
                        strSQL = "SELECT IDWoerterbuchProduktionInhalt, IDWoerterbuchProduktion, IDBegriff, Begriff, BegriffRTF, Kurz, KurzRTF, IDProduktVersion, IDWeiterePublikationen, IDOrganisation, Abkuerzung, Definition, DefinitionRTF, Expertenanmerkung, Quellen, Anmerkungen, Langdefinitionen, BildLink, BildDatei, BildExt, BildBezeichnung, Ausgabedatum, Aenderungsdatum, Ausserkraftdatum, Veraltet, nAktiv, BegriffBook, BegriffMitKurz, strInhaltNummer, PubArt, Sortierung, Seite"
                        strSQL = strSQL & " FROM staWoerterbuchProduktionInhalt"
                        strSQL = strSQL & " WHERE IDWoerterbuchProduktion =''"
                        Objcmd = New OleDbCommand(strSQL, myConnData)
                        dtWriteData.Dispose()
                        dtWriteData = New DataTable
                        adapter = New OleDbDataAdapter(Objcmd)
                        adapter.Fill(dtWriteData)
                    Catch ex As Exception
                    Finally
                        adapter.Dispose()
                        Objcmd.Dispose()
                    End Try
                    ' dsServerDaten must contain a table named staWoerterbuchProduktionInhalt.
                    ' Each server row becomes one added row, and each of them is sent as an
                    ' INSERT.
                    For Each rowServer In UDWBDaten.dsServerDaten.Tables("staWoerterbuchProduktionInhalt").Rows
                        rowAdd = dtWriteData.NewRow
                        rowAdd.BeginEdit()
                        For Each col In dtWriteData.Columns
                            rowAdd(col.ColumnName) = rowServer(col.ColumnName)
                        Next
                        rowAdd.EndEdit()
                        dtWriteData.Rows.Add(rowAdd)
                    Next
                    ' The adapter is rebuilt on the full table select so the command builder can
                    ' generate the INSERT for the rows added above.
                    strSQL = "SELECT IDWoerterbuchProduktionInhalt, IDWoerterbuchProduktion, IDBegriff, Begriff, BegriffRTF, Kurz, KurzRTF, IDProduktVersion, IDWeiterePublikationen, IDOrganisation, Abkuerzung, Definition, DefinitionRTF, Expertenanmerkung, Quellen, Anmerkungen, Langdefinitionen, BildLink, BildDatei, BildExt, BildBezeichnung, Ausgabedatum, Aenderungsdatum, Ausserkraftdatum, Veraltet, nAktiv, BegriffBook, BegriffMitKurz, strInhaltNummer, PubArt, Sortierung, Seite"
                    strSQL = strSQL & " FROM staWoerterbuchProduktionInhalt"
                    adapter = New OleDbDataAdapter(strSQL, myConnData)
                    cb = New OleDbCommandBuilder(adapter)
                    adapter.InsertCommand = cb.GetInsertCommand
                    adapter.UpdateCommand = cb.GetUpdateCommand
                    adapter.Update(dtWriteData)
                    cb.Dispose()
                    adapter.Dispose()

                    Try
                        ' Same pattern as for the terms: fetch the links table's column set, copy
                        ' every server link row into it, then insert them all.
                        strSQL = "SELECT IDWoerterbuchProduktionLinks, IDWoerterbuchProduktion, IDBegriffLinks, IDBegriff, IDBegriffZU, BStart, BEnde, LinkText, Word, Veraltet, nAktiv"
                        strSQL = strSQL & " FROM staWoerterbuchProduktionLinks"
                        strSQL = strSQL & " WHERE IDWoerterbuchProduktion =''"
                        Objcmd = New OleDbCommand(strSQL, myConnData)
                        dtWriteData.Dispose()
                        dtWriteData = New DataTable
                        adapter = New OleDbDataAdapter(Objcmd)
                        adapter.Fill(dtWriteData)
                    Catch ex As Exception
                    Finally
                        adapter.Dispose()
                        Objcmd.Dispose()
                    End Try
                    ' dsServerDaten must also contain staWoerterbuchProduktionLinks; an empty
                    ' table just inserts nothing.
                    For Each rowServer In UDWBDaten.dsServerDaten.Tables("staWoerterbuchProduktionLinks").Rows
                        rowAdd = dtWriteData.NewRow
                        rowAdd.BeginEdit()
                        For Each col In dtWriteData.Columns
                            rowAdd(col.ColumnName) = rowServer(col.ColumnName)
                        Next
                        rowAdd.EndEdit()
                        dtWriteData.Rows.Add(rowAdd)
                    Next
                    strSQL = "SELECT IDWoerterbuchProduktionLinks, IDWoerterbuchProduktion, IDBegriffLinks, IDBegriff, IDBegriffZU, BStart, BEnde, LinkText, Word, Veraltet, nAktiv"
                    strSQL = strSQL & " FROM staWoerterbuchProduktionLinks"
                    adapter = New OleDbDataAdapter(strSQL, myConnData)
                    cb = New OleDbCommandBuilder(adapter)
                    adapter.InsertCommand = cb.GetInsertCommand
                    adapter.UpdateCommand = cb.GetUpdateCommand
                    adapter.Update(dtWriteData)
                    cb.Dispose()
                    adapter.Dispose()
                End If
                ' Logged for every new production, whether or not content was downloaded.
                subMeldung("Wörterbuch Produktion " & row("Bezeichnung") & " hinzugefügt")
            ElseIf row("upDelete") = True Then
                ' Deletes the header, then the terms, then the links, each by the ID passed as a
                ' string. A delete that matches no rows simply removes nothing.
                strSQL = "DELETE FROM staWoerterbuchProduktion WHERE IDWoerterbuchProduktion = ?"
                Objcmd = New OleDbCommand(strSQL, myConnData)
                Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                Objcmd.ExecuteNonQuery()
                Objcmd.Dispose()
                strSQL = "DELETE FROM staWoerterbuchProduktionInhalt WHERE IDWoerterbuchProduktion = ?"
                Objcmd = New OleDbCommand(strSQL, myConnData)
                Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                Objcmd.ExecuteNonQuery()
                Objcmd.Dispose()
                strSQL = "DELETE FROM staWoerterbuchProduktionLinks WHERE IDWoerterbuchProduktion = ?"
                Objcmd = New OleDbCommand(strSQL, myConnData)
                Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                Objcmd.ExecuteNonQuery()
                Objcmd.Dispose()
                subMeldung("Wörterbuch Produktion " & row("Bezeichnung") & " gelöscht")
            Else

                Try
                    ' Loads only the local header row for this ID so it can be overwritten in
                    ' place.
                    strSQL = "SELECT IDWoerterbuchProduktion, Bezeichnung, Stichdatum, Aenderungsdatum, CountBegriffe, CountLink, nAktiv"
                    strSQL = strSQL & " FROM staWoerterbuchProduktion"
                    strSQL &= " WHERE IDWoerterbuchProduktion = ?"
                    Objcmd = New OleDbCommand(strSQL, myConnData)
                    Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                    dtWriteData.Dispose()
                    dtWriteData = New DataTable
                    adapter = New OleDbDataAdapter(Objcmd)
                    adapter.Fill(dtWriteData)
                Catch ex As Exception
                Finally
                    adapter.Dispose()
                    Objcmd.Dispose()
                End Try
                ' With no local row for this ID, nothing is written and nothing is logged for this
                ' production.
                If dtWriteData.Rows.Count > 0 Then
                    ' Assigning the server values to the loaded row marks it as modified, so the
                    ' Update below sends an UPDATE rather than an INSERT.
                    rowAdd = dtWriteData.Rows(0)
                    rowAdd.BeginEdit()
                    For Each col In dtWriteData.Columns
                        rowAdd(col.ColumnName) = row(col.ColumnName)
                    Next
                    rowAdd.EndEdit()
                    strSQL = "SELECT IDWoerterbuchProduktion, Bezeichnung, Stichdatum, Aenderungsdatum, CountBegriffe, CountLink, nAktiv"
                    strSQL = strSQL & " FROM staWoerterbuchProduktion"
                    adapter = New OleDbDataAdapter(strSQL, myConnData)
                    cb = New OleDbCommandBuilder(adapter)
                    adapter.InsertCommand = cb.GetInsertCommand
                    adapter.UpdateCommand = cb.GetUpdateCommand
                    adapter.Update(dtWriteData)
                    dtWriteData.AcceptChanges()
                    cb.Dispose()
                    adapter.Dispose()
                    ' Terms and links are replaced only when upDownload is True; otherwise only
                    ' the header row is updated.
                    If row("upDownload") = True Then
                        UDWBDaten = aktRENBEDORService.UpdateWBDaten(row("IDWoerterbuchProduktion"), Now, Now, strName, strOrt, strMachineID, strLizenzkey, strRegistrierkey, strFreischaltkey, False)
                        ' On a non-empty strMeldung the local terms and links are left as they
                        ' were, and the message is logged.
                        If UDWBDaten.strMeldung = "" Then
                            ' Clears the current terms and links for this ID before the server
                            ' copy is inserted, in the same steps as the new-production branch.
                            strSQL = "DELETE FROM staWoerterbuchProduktionInhalt WHERE IDWoerterbuchProduktion = ?"
                            Objcmd = New OleDbCommand(strSQL, myConnData)
                            Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                            Objcmd.ExecuteNonQuery()
                            Objcmd.Dispose()
                            strSQL = "DELETE FROM staWoerterbuchProduktionLinks WHERE IDWoerterbuchProduktion = ?"
                            Objcmd = New OleDbCommand(strSQL, myConnData)
                            Objcmd.Parameters.AddWithValue("@IDWoerterbuchProduktion", row("IDWoerterbuchProduktion").ToString())
                            Objcmd.ExecuteNonQuery()
                            Objcmd.Dispose()

                            Try
                                strSQL = "SELECT IDWoerterbuchProduktionInhalt, IDWoerterbuchProduktion, IDBegriff, Begriff, BegriffRTF, Kurz, KurzRTF, IDProduktVersion, IDWeiterePublikationen, IDOrganisation, Abkuerzung, Definition, DefinitionRTF, Expertenanmerkung, Quellen, Anmerkungen, Langdefinitionen, BildLink, BildDatei, BildExt, BildBezeichnung, Ausgabedatum, Aenderungsdatum, Ausserkraftdatum, Veraltet, nAktiv, BegriffBook, BegriffMitKurz, strInhaltNummer, PubArt, Sortierung, Seite"
                                strSQL = strSQL & " FROM staWoerterbuchProduktionInhalt"
                                strSQL = strSQL & " WHERE IDWoerterbuchProduktion =''"
                                Objcmd = New OleDbCommand(strSQL, myConnData)
                                dtWriteData.Dispose()
                                dtWriteData = New DataTable
                                adapter = New OleDbDataAdapter(Objcmd)
                                adapter.Fill(dtWriteData)
                            Catch ex As Exception
                            Finally
                                adapter.Dispose()
                                Objcmd.Dispose()
                            End Try
                            ' Each row from the server's terms table is inserted as a new row; the
                            ' server table must hold every local column name.
                            For Each rowServer In UDWBDaten.dsServerDaten.Tables("staWoerterbuchProduktionInhalt").Rows
                                rowAdd = dtWriteData.NewRow
                                rowAdd.BeginEdit()
                                For Each col In dtWriteData.Columns
                                    rowAdd(col.ColumnName) = rowServer(col.ColumnName)
                                Next
                                rowAdd.EndEdit()
                                dtWriteData.Rows.Add(rowAdd)
                            Next
                            strSQL = "SELECT IDWoerterbuchProduktionInhalt, IDWoerterbuchProduktion, IDBegriff, Begriff, BegriffRTF, Kurz, KurzRTF, IDProduktVersion, IDWeiterePublikationen, IDOrganisation, Abkuerzung, Definition, DefinitionRTF, Expertenanmerkung, Quellen, Anmerkungen, Langdefinitionen, BildLink, BildDatei, BildExt, BildBezeichnung, Ausgabedatum, Aenderungsdatum, Ausserkraftdatum, Veraltet, nAktiv, BegriffBook, BegriffMitKurz, strInhaltNummer, PubArt, Sortierung, Seite"
                            strSQL = strSQL & " FROM staWoerterbuchProduktionInhalt"
                            adapter = New OleDbDataAdapter(strSQL, myConnData)
                            cb = New OleDbCommandBuilder(adapter)
                            adapter.InsertCommand = cb.GetInsertCommand
                            adapter.UpdateCommand = cb.GetUpdateCommand
                            adapter.Update(dtWriteData)
                            cb.Dispose()
                            adapter.Dispose()

                            Try
                                strSQL = "SELECT IDWoerterbuchProduktionLinks, IDWoerterbuchProduktion, IDBegriffLinks, IDBegriff, IDBegriffZU, BStart, BEnde, LinkText, Word, Veraltet, nAktiv"
                                strSQL = strSQL & " FROM staWoerterbuchProduktionLinks"
                                strSQL = strSQL & " WHERE IDWoerterbuchProduktion =''"
                                Objcmd = New OleDbCommand(strSQL, myConnData)
                                dtWriteData.Dispose()
                                dtWriteData = New DataTable
                                adapter = New OleDbDataAdapter(Objcmd)
                                adapter.Fill(dtWriteData)
                            Catch ex As Exception
                            Finally
                                adapter.Dispose()
                                Objcmd.Dispose()
                            End Try
                            ' The links are replaced in the same way as the terms above.
                            For Each rowServer In UDWBDaten.dsServerDaten.Tables("staWoerterbuchProduktionLinks").Rows
                                rowAdd = dtWriteData.NewRow
                                rowAdd.BeginEdit()
                                For Each col In dtWriteData.Columns
                                    rowAdd(col.ColumnName) = rowServer(col.ColumnName)
                                Next
                                rowAdd.EndEdit()
                                dtWriteData.Rows.Add(rowAdd)
                            Next
                            strSQL = "SELECT IDWoerterbuchProduktionLinks, IDWoerterbuchProduktion, IDBegriffLinks, IDBegriff, IDBegriffZU, BStart, BEnde, LinkText, Word, Veraltet, nAktiv"
                            strSQL = strSQL & " FROM staWoerterbuchProduktionLinks"
                            adapter = New OleDbDataAdapter(strSQL, myConnData)
                            cb = New OleDbCommandBuilder(adapter)
                            adapter.InsertCommand = cb.GetInsertCommand
                            adapter.UpdateCommand = cb.GetUpdateCommand
                            adapter.Update(dtWriteData)
                            cb.Dispose()
                            adapter.Dispose()
                        Else
                            subMeldung("Wörterbuch Produktion " & row("Bezeichnung") & " Meldung: " & UDWBDaten.strMeldung)
                        End If
                    End If
                    ' Logged once the header is updated, whether the download was skipped, gave a
                    ' message or wrote content.
                    subMeldung("Wörterbuch Produktion " & row("Bezeichnung") & " geändert")
                End If
            End If
        Next
    End Function

#End Region

End Module
