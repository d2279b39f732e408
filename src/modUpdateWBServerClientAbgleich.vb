' Compares the production dictionaries held on the server, passed in as a DataSet, with those
' referenced locally. It returns in dsClientUp only the rows that need action, each tagged with
' Boolean flags. MakeWBServerClientAbgleich loads the local rows through GetUpdateWBClientDaten
' and adds the four flag columns. MakeWBDetailVergleich then marks changed and new server rows,
' MakeWBDetailVergleichDelete marks rows the server no longer has, and
' GetUpdateWBClientDetailDaten marks rows whose detail counts are off. MakeNeu finally copies
' every row flagged upAenderung into the result. The order matters: rows added from the server are
' found again by the delete check, and the count check skips rows already flagged.
Imports System.Data.OleDb
Module modUpdateWBServerClientAbgleich

    '----------------------------------------------------------------
    Public Function MakeWBServerClientAbgleich(ByRef dsClientUp As DataSet, ByRef dsServer As DataSet) As String
        '----------------------------------------------------------------
        'Return String als Rückgabe
        '------------------------------------------
        '"NO"               = kein WB vorhanden
        '"YES"              = WB wurde erfolgreich aktualisiert
        '------------------------------------------
        '----------------------------------------------------------------
        MakeWBServerClientAbgleich = ""

        ' A fresh DataSet is created on each call, so adding the dictionary table inside
        ' GetUpdateWBClientDaten cannot collide with an existing table.
        Dim dsClient As New DataSet
        If Not GetUpdateWBClientDaten(dsClient) Then
            dsClient.Dispose()
            Return "NO"
        End If

        '----------------------------------------
        'Änderungsspalten dem Client hinzufügen
        '(upAenderung, upNeu, upDownload, upDelete)
        '----------------------------------------
        dsClient.Tables("staWoerterbuchProduktion").Columns.Add("upAenderung", Type.GetType("System.Boolean"))
        dsClient.Tables("staWoerterbuchProduktion").Columns.Add("upNeu", Type.GetType("System.Boolean"))
        dsClient.Tables("staWoerterbuchProduktion").Columns.Add("upDownload", Type.GetType("System.Boolean"))
        dsClient.Tables("staWoerterbuchProduktion").Columns.Add("upDelete", Type.GetType("System.Boolean"))

        '----------------------------------------
        'DataVergleich Server - Client durchführen
        '----------------------------------------
        If Not MakeWBDetailVergleich(dsServer, dsClient) Then
            Return "NO"
        End If

        '----------------------------------------
        'ClientUpdateDataSet mit allen Änderungen
        'und neuen Einträgen füllen
        '----------------------------------------
        dsClientUp = dsClient.Copy

        ' Copy keeps the schema, including the flag columns and the primary key. Clearing the rows
        ' leaves an empty table that MakeNeu fills with flagged rows only.
        dsClientUp.Tables("staWoerterbuchProduktion").Clear()

        '----------------------------------------
        'Geänderte und neue Einträge übertragen
        '----------------------------------------
        MakeNeu(dsClient, dsClientUp)

        dsClient.Dispose()
        Return "YES"

    End Function

    ''' <summary>
    ''' Returns True when at least one row was flagged by any of the three checks. The server
    ''' DataSet is modified too, because NULL Boolean and string values in its matched rows are
    ''' replaced.
    ''' </summary>
    Private Function MakeWBDetailVergleich(ByRef dsServer As DataSet, ByRef dsClient As DataSet) As Boolean

        '----------------------------------------------------------------
        'Datenvergleich -> kopieren der geänderten Daten in ClientDataSet
        'wird für die Downloaden Funktion benötigt (aus Server auslesen -> senden)
        '----------------------------------------------------------------
        MakeWBDetailVergleich = False

        Dim bolAenderungen As Boolean = False
        Dim bolDetailAenderung As Boolean = False
        Dim drClient As DataRow

        'Zugehöriges Element und Änderung suchen
        Dim rows() As DataRow

        For Each drServer As DataRow In dsServer.Tables("staWoerterbuchProduktion").Rows

            ' The ID is wrapped in quotes so it forms a string literal in the filter expression;
            ' only the first match is used.
            rows = dsClient.Tables("staWoerterbuchProduktion").Select("IDWoerterbuchProduktion = '" & drServer("IDWoerterbuchProduktion") & "'")

            If rows.GetLength(0) > 0 Then  'Eintrag gefunden

                drClient = rows(0)
                bolDetailAenderung = False

                ' Every column of the server table is looked up in the client row, so the client
                ' table must have each of them. NULL Booleans become False and NULL strings become
                ' empty on both rows first, so NULL against False or an empty string is not seen
                ' as a change.
                For Each column As DataColumn In dsServer.Tables("staWoerterbuchProduktion").Columns
                    If column.DataType.ToString = "System.Boolean" Then
                        If IsDBNull(drServer(column.ColumnName)) Then ' Wert NULL

                            drServer.BeginEdit()
                            drServer(column.ColumnName) = False
                            drServer.EndEdit()

                        End If
                        If IsDBNull(drClient(column.ColumnName)) Then ' Wert NULL

                            drClient.BeginEdit()
                            drClient(column.ColumnName) = False
                            drClient.EndEdit()

                        End If
                    End If
                    If column.DataType.ToString = "System.String" Then
                        If IsDBNull(drClient(column.ColumnName)) Then ' Wert NULL

                            drClient.BeginEdit()
                            drClient(column.ColumnName) = ""
                            drClient.EndEdit()

                        End If
                        If IsDBNull(drServer(column.ColumnName)) Then ' Wert NULL

                            drServer.BeginEdit()
                            drServer(column.ColumnName) = ""
                            drServer.EndEdit()

                        End If
                    End If


                    ' After that, only columns of other types, such as dates and numbers, can
                    ' still be NULL. Both NULL means equal, one NULL means changed, and otherwise
                    ' the values are compared with <>.
                    If Not (IsDBNull(drClient(column.ColumnName)) And IsDBNull(drServer(column.ColumnName))) Then

                        If IsDBNull(drServer(column.ColumnName)) Then ' Wert NULL

                            If Not IsDBNull(drClient(column.ColumnName)) Then ' Wert NULL
                                bolDetailAenderung = True

                            End If
                        ElseIf IsDBNull(drClient(column.ColumnName)) Then ' Wert NULL
                            bolDetailAenderung = True

                        ElseIf drClient.Item(column.ColumnName) <> drServer.Item(column.ColumnName) Then
                            bolDetailAenderung = True

                        End If
                    End If
                Next

                '----------------------------------------------------------------
                'DetailVergleich, wenn sich die Hauptwerte geändert haben, dann 
                'Änderung und alle Detaildaten vom Server auf Client übertragen
                '(alle Detaildaten werden überschrieben)
                '----------------------------------------------------------------
                If bolDetailAenderung Then

                    ' Any differing column marks the row as changed, but upDownload becomes True
                    ' only if Aenderungsdatum, CountBegriffe or CountLink differ. Example: if only
                    ' Bemerkung differs, upAenderung is True and upDownload stays False.
                    drClient.BeginEdit()
                    drClient("upDownload") = False

                    For Each column As DataColumn In dsServer.Tables("staWoerterbuchProduktion").Columns
                        Dim strColumnName As String = column.ColumnName
                        Select Case strColumnName
                            ' These columns are compared before copying, because after the
                            ' assignment below the two values would always match.
                            Case "Aenderungsdatum", "CountBegriffe", "CountLink" ' vergleichen
                                If Not (IsDBNull(drClient(column.ColumnName)) And IsDBNull(drServer(column.ColumnName))) Then

                                    If IsDBNull(drServer(column.ColumnName)) Then ' Wert NULL

                                        If Not IsDBNull(drClient(column.ColumnName)) Then ' Wert NULL
                                            drClient("upDownload") = True

                                        End If
                                    ElseIf IsDBNull(drClient(column.ColumnName)) Then ' Wert NULL
                                        drClient("upDownload") = True

                                    ElseIf drClient.Item(column.ColumnName) <> drServer.Item(column.ColumnName) Then
                                        drClient("upDownload") = True

                                    End If
                                End If

                                drClient.Item(column.ColumnName) = drServer.Item(column.ColumnName)

                            Case Else
                                ' All other server columns overwrite the client values without
                                ' comparison.
                                drClient.Item(column.ColumnName) = drServer.Item(column.ColumnName)
                        End Select

                    Next

                    drClient("upAenderung") = True
                    drClient("upNeu") = False
                    drClient("upDelete") = False

                    drClient.EndEdit()
                    bolAenderungen = True

                End If
            Else ' nicht Vorhanden -> neuer Datensatz erstellen

                ' No client row has this ID, so adding it cannot clash with the primary key. The
                ' new row takes all server values and is flagged as new and for download.
                drClient = dsClient.Tables("staWoerterbuchProduktion").NewRow()
                drClient.BeginEdit()

                For Each column As DataColumn In dsServer.Tables("staWoerterbuchProduktion").Columns

                    drClient.Item(column.ColumnName) = drServer.Item(column.ColumnName)

                Next

                drClient("upAenderung") = True
                drClient("upNeu") = True
                drClient("upDownload") = True
                drClient("upDelete") = False

                drClient.EndEdit()

                dsClient.Tables("staWoerterbuchProduktion").Rows.Add(drClient)

                bolAenderungen = True
            End If
        Next

        '----------------------------------------------------------------
        'Datenvergleich -> entfernte Einträge suchen und kennzeichnen.
        'wichtig für die UpDown Funktion
        '-> suchen der Server nicht mehr vorhanden Daten
        '----------------------------------------------------------------
        MakeWBDetailVergleichDelete(dsServer, dsClient, bolAenderungen)

        '----------------------------------------------------------------
        'WB Server - Client Detaildaten abgleichen und kennzeichnen (upAenderung)
        'nur Client aktualisieren.
        'wird für den Up/Download benötigt
        '----------------------------------------------------------------
        Call GetUpdateWBClientDetailDaten(dsClient, bolAenderungen)

        ' Marks all rows as unchanged in their DataRowState; the flag values set above stay in the
        ' columns.
        dsClient.Tables("staWoerterbuchProduktion").AcceptChanges()

        '----------------------------------------------------------------
        '----------------------------------------------------------------
        Return bolAenderungen
        '----------------------------------------------------------------
        '----------------------------------------------------------------

    End Function

    ''' <summary>
    ''' Client rows whose ID is missing on the server stay in the table and are only flagged with
    ''' upAenderung and upDelete. upNeu and upDownload are left as they are, which is NULL for rows
    ''' loaded locally.
    ''' </summary>
    Private Sub MakeWBDetailVergleichDelete(ByRef dsServer As DataSet, ByRef dsClient As DataSet, ByRef bolAenderungen As Boolean)

        Dim drClient As DataRow
        Dim rows() As DataRow
        'Datenvergleich -> entfernte Einträge suchen und kennzeichnen.
        'wichtig für die UpDown Funktion
        'für UpDownload wird kein Eintrag entfernt.
        'über das Änderungsflag wird dann die Löschung auf dem Server ausgelöst

        For Each drClient In dsClient.Tables("staWoerterbuchProduktion").Rows

            ' Rows added from the server in MakeWBDetailVergleich are found here, so they are
            ' never flagged for deletion.
            rows = dsServer.Tables("staWoerterbuchProduktion").Select("IDWoerterbuchProduktion = '" & drClient("IDWoerterbuchProduktion") & "'")

            If rows.GetLength(0) = 0 Then ' nicht gefunden

                drClient("upAenderung") = True
                drClient("upDelete") = True

                bolAenderungen = True

            End If
        Next

    End Sub

    Private Function MakeNeu(ByRef dsClient As DataSet, ByRef dsClientUp As DataSet) As Boolean

        Dim strTabelleMain As String = "staWoerterbuchProduktion"
        Dim drRowClientUp As DataRow

        'Alle geänderte Datensätze (upAenderung = True)
        For Each drRow As DataRow In dsClient.Tables(strTabelleMain).Select("upAenderung = True")
            drRowClientUp = dsClientUp.Tables(strTabelleMain).NewRow()

            drRowClientUp.BeginEdit()

            'alle Spalten des Datensatzes
            For Each clmColumn As DataColumn In dsClient.Tables(strTabelleMain).Columns
                drRowClientUp.Item(clmColumn.ColumnName) = drRow.Item(clmColumn.ColumnName)

                ' Boolean NULLs are written as False in the copy. For example, a row flagged only
                ' for deletion carries upNeu and upDownload as False instead of NULL.
                If clmColumn.DataType.ToString = "System.Boolean" Then
                    If IsDBNull(drRowClientUp(clmColumn.ColumnName)) Then
                        drRowClientUp(clmColumn.ColumnName) = False
                    End If
                End If

            Next

            drRowClientUp.EndEdit()

            dsClientUp.Tables(strTabelleMain).Rows.Add(drRowClientUp)

        Next

        ' Accepting leaves the copied rows in the Unchanged state, so the result carries the flag
        ' values but no pending row states.
        dsClientUp.Tables(strTabelleMain).AcceptChanges()

    End Function

End Module
