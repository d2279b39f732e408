Imports System.Data.OleDb

''' <summary>
''' Writes the rows that MakeServerClientAbgleich or MakeAppServerClientAbgleich flagged into the
''' table of the same name in RENBEDOR3.fgd, as WriteUpdateWBServerClient does for the dictionary,
''' and fetches the files of the rows flagged for download into the data folder.
''' </summary>
Module modUpdateServerClientSchreiben

    ''' <summary>
    ''' These names are left out of the written column list: the four flags that the comparison
    ''' adds, and md5FGDCheck. None of them ever appears in an INSERT or UPDATE.
    ''' </summary>
    Private ReadOnly strFlagSpalten As String() = {"upAenderung", "upNeu", "upDownload", "upDelete", "md5FGDCheck"}

    Public Function WriteUpdateServerClient(ByRef dsClientUPDaten As DataSet, ByRef strMeldung As String, ByRef aktRENBEDORService As RENBEDORService, ByVal datStichdatum As DateTime, ByVal datLetztesStichdatum As DateTime, ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String, ByVal bolNurInhalt As Boolean) As Boolean
        ' Files are fetched only for a full update: with bolNurInhalt True the rows are written,
        ' but no download starts.
        Return WriteUpdate(dsClientUPDaten, strMeldung, Not bolNurInhalt)
    End Function

    Public Function WriteUpdateAppServerClient(ByRef dsClientUPDaten As DataSet, ByRef strMeldung As String, ByRef aktRENBEDORService As RENBEDORService, ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String) As Boolean
        Return WriteUpdate(dsClientUPDaten, strMeldung, True)
    End Function

    ''' <summary>
    ''' Inserts the rows flagged upNeu, deletes those flagged upDelete and updates the others, keyed
    ''' by the table's first column. Each step is logged in front of strMeldung. False when the
    ''' database could not be opened or a write failed; the writes before the failure stay.
    ''' </summary>
    Private Function WriteUpdate(ByVal dsUpdate As DataSet, ByRef strMeldung As String, ByVal bolDownload As Boolean) As Boolean
        ' Collects this run's log with the newest line first; it is put in front of strMeldung
        ' only at the end, even when a write has failed.
        Dim strAktMeldung As String = ""
        Dim dcnWrite As OleDbConnection
        Dim bolOK As Boolean = True

        Try
            dcnWrite = New OleDbConnection(strConnectionWrite)
            dcnWrite.Open()
        Catch ex As Exception
            strMeldung = Now & " Fehler Datenschreiben: " & ex.Message & vbNewLine & strMeldung
            Return False
        End Try

        ' One handler covers all tables and rows, so the first failing statement stops the rest of
        ' the run.
        Try
            For Each dtUpdate As DataTable In dsUpdate.Tables
                If dtUpdate.Rows.Count = 0 Then
                    Continue For
                End If

                Dim colSpalten As New List(Of String)
                ' The key is the first column, as in the comparison, whose result table is a clone
                ' of the local one and so keeps its column order.
                Dim strSchluessel As String = dtUpdate.Columns(0).ColumnName

                For Each dcUpdate As DataColumn In dtUpdate.Columns
                    ' For the columns IDArtikel, Name, ArtikelLink, upAenderung, upNeu, upDownload
                    ' and upDelete, the list is IDArtikel, Name, ArtikelLink, in table order; the
                    ' placeholders below rely on that order.
                    If Array.IndexOf(strFlagSpalten, dcUpdate.ColumnName) < 0 Then
                        colSpalten.Add(dcUpdate.ColumnName)
                    End If
                Next

                For Each drUpdate As DataRow In dtUpdate.Rows
                    Dim colWerte As New List(Of Object)
                    Dim strSQL As String

                    ' The flags are Objects that convert to Boolean here; the comparison sets all
                    ' four on every row it adds, so none of them is NULL.
                    If drUpdate("upNeu") Then
                        ' With IDArtikel and Name this gives INSERT INTO [tab] ([IDArtikel],
                        ' [Name]) VALUES (?, ?).
                        strSQL = "INSERT INTO [" & dtUpdate.TableName & "] ([" & String.Join("], [", colSpalten) & "]) VALUES (" & String.Join(", ", colSpalten.Select(Function(s) "?")) & ")"
                        colWerte.AddRange(colSpalten.Select(Function(s) drUpdate(s)))
                        ' The line is logged before the statement runs, so a failing write still
                        ' leaves its line, under the error line that the handler adds.
                        subMeldung(strAktMeldung, dtUpdate.TableName & " " & drUpdate(strSchluessel) & " hinzugefügt")
                    ElseIf drUpdate("upDelete") Then
                        strSQL = "DELETE FROM [" & dtUpdate.TableName & "] WHERE [" & strSchluessel & "] = ?"
                        colWerte.Add(drUpdate(strSchluessel))
                        subMeldung(strAktMeldung, dtUpdate.TableName & " " & drUpdate(strSchluessel) & " gelöscht")
                    Else
                        ' With IDArtikel and Name this gives UPDATE [tab] SET [IDArtikel] = ?,
                        ' [Name] = ? WHERE [IDArtikel] = ?. The key is set to its own value, and
                        ' its value is added twice, last for the WHERE, because the placeholders
                        ' bind by position.
                        strSQL = "UPDATE [" & dtUpdate.TableName & "] SET [" & String.Join("] = ?, [", colSpalten) & "] = ? WHERE [" & strSchluessel & "] = ?"
                        colWerte.AddRange(colSpalten.Select(Function(s) drUpdate(s)))
                        colWerte.Add(drUpdate(strSchluessel))
                        subMeldung(strAktMeldung, dtUpdate.TableName & " " & drUpdate(strSchluessel) & " geändert")
                    End If

                    Using cmdWrite As New OleDbCommand(strSQL, dcnWrite)
                        For Each objWert As Object In colWerte
                            cmdWrite.Parameters.AddWithValue("?", objWert)
                        Next
                        cmdWrite.ExecuteNonQuery()
                    End Using

                    ' New rows carry upDownload True from the comparison, and deleted rows never
                    ' fetch files. And does not short-circuit, so all three values are read on
                    ' every row.
                    If bolDownload And drUpdate("upDownload") And Not drUpdate("upDelete") Then
                        GetDateien(drUpdate, strAktMeldung)
                    End If
                Next
            Next
        Catch ex As Exception
            subMeldung(strAktMeldung, "Fehler Datenschreiben: " & ex.Message)
            bolOK = False
        Finally
            dcnWrite.Close()
            dcnWrite.Dispose()
        End Try

        strMeldung = strAktMeldung & strMeldung
        Return bolOK
    End Function

    ''' <summary>
    ''' Fetches the file of each link column (e.g. ArtikelLink) into the data folder under the name
    ''' in its file column (ArtikelDatei), through the proxy settings.
    ''' </summary>
    Private Sub GetDateien(ByVal drUpdate As DataRow, ByRef strAktMeldung As String)
        For Each dcLink As DataColumn In drUpdate.Table.Columns
            ' ArtikelLink (11 characters) gives Left(…, 7) = Artikel, so the file column is
            ' ArtikelDatei. Math.Max keeps the length from going negative for names shorter than
            ' four characters.
            Dim strDateiSpalte As String = Left(dcLink.ColumnName, Math.Max(dcLink.ColumnName.Length - 4, 0)) & "Datei"

            ' Appending "" turns a NULL link or file name into "", so a row where either is empty
            ' fetches nothing for that column.
            If dcLink.ColumnName.EndsWith("Link") AndAlso drUpdate.Table.Columns.Contains(strDateiSpalte) AndAlso drUpdate(dcLink) & "" <> "" AndAlso drUpdate(strDateiSpalte) & "" <> "" Then
                Try
                    Using wcDatei As New Net.WebClient()
                        wcDatei.Proxy = GetWebProxy()
                        ' Each file gets a fresh client with the current proxy settings, and an
                        ' existing file of that name is overwritten. A failed download is only
                        ' logged and does not make WriteUpdate return False.
                        wcDatei.DownloadFile(CStr(drUpdate(dcLink)), strSYSDBPfad & "\" & drUpdate(strDateiSpalte))
                    End Using
                    subMeldung(strAktMeldung, "Datei " & drUpdate(strDateiSpalte) & " geladen")
                Catch ex As Exception
                    subMeldung(strAktMeldung, "Datei " & drUpdate(strDateiSpalte) & " konnte nicht geladen werden: " & ex.Message)
                End Try
            End If
        Next
    End Sub

    Private Sub subMeldung(ByRef strAktMeldung As String, ByVal strMeldung As String)
        strAktMeldung = Now & " " & strMeldung & vbNewLine & strAktMeldung
    End Sub
End Module
