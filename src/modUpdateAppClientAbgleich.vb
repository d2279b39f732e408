' Copies a fixed set of server tables into a DataSet supplied by the caller and, when the global
' switch bolMakeMD5Lokal is True, stamps each file-bearing row with a checksum computed from a
' local file. GetUpdateAppClientDaten opens one OleDb connection held in a module field and points
' a second module field at the caller's DataSet. It then runs the Write routines in a fixed order;
' each one runs a SELECT over a whole source and fills a new DataTable. Seven of these tables get
' an extra string column md5FGDCheck, which MakeLocalMD5 fills after the connection is closed,
' reading only the loaded rows and the local disk.
Imports System.Data.OleDb
Imports System.IO

Module modUpdateAppClientAbgleich

    ''' <summary>
    ''' Shared by every Write routine and opened and closed only inside GetUpdateAppClientDaten, so
    ''' those routines can only run while that function is executing.
    ''' </summary>
    Dim myConnData As OleDbConnection
    ''' <summary>
    ''' Refers to the very DataSet object passed in, so every table added here appears in the
    ''' caller's DataSet; MakeLocalMD5 reads the same tables later.
    ''' </summary>
    Dim dsUpdate As DataSet

    ''' <summary>
    ''' Returns True once all loads have been attempted, even if some of them failed, because each
    ''' Write routine swallows its own exceptions. It returns the default False only when the
    ''' connection cannot be opened, and in that case the DataSet is not touched.
    ''' </summary>
    Public Function GetUpdateAppClientDaten(ByRef dsClientDaten As DataSet) As Boolean

        Try
            myConnData = New OleDbConnection(strConnectionRead)
            myConnData.Open()
        Catch ex As Exception
            Exit Function
        End Try

        dsUpdate = dsClientDaten

        ' The loads share the single open connection and run one after another, and each adds
        ' table names the others do not use; all of them must finish before the connection is
        ' closed below.
        WriteAppLizenzenArtikel()
        WriteNews()
        WriteLink()
        WriteStruktur()
        WriteAktuellStrasse()
        WriteAktuellSchiene()

        myConnData.Close()
        myConnData.Dispose()

        ' Hashing comes after the close because it needs only the filled tables and files under
        ' strSYSDBPfad, not the database.
        If bolMakeMD5Lokal = True Then
            MakeLocalMD5()
        End If

        GetUpdateAppClientDaten = True

    End Function

    ''' <summary>
    ''' Every Write routine follows the same pattern: build a SELECT without a WHERE clause, add an
    ''' empty table under the target name, then let the adapter derive the columns from the query
    ''' result and load all rows. Tables.Add raises an exception if the DataSet already holds a
    ''' table of that name, and the empty Catch then skips the fill, so the caller's DataSet must
    ''' not contain these tables yet.
    ''' </summary>
    Private Function WriteAppLizenzenArtikel() As String

        Dim myComData As OleDbCommand
        Dim myAdapClient As OleDbDataAdapter
        Dim strSQL As String

        strSQL = "SELECT IDAppLizenzenArtikel, IDAppLizenzen, AppLizenznummer, IDArtikel, Ausgabedatum, IDArt, ZusatzWert, nAktiv"
        strSQL = strSQL & " FROM staAppLizenzenArtikel"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppLizenzenArtikel")
            myAdapClient = New OleDbDataAdapter(myComData)
            ' With default adapter settings, Fill accepts the loaded rows, so they start out
            ' Unchanged.
            myAdapClient.Fill(dsUpdate, "staAppLizenzenArtikel")
        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads the news rows as returned by the source; this data gets no check column because no
    ''' file name is read here.
    ''' </summary>
    Private Function WriteNews() As String

        Dim myComData As OleDbCommand
        Dim myAdapClient As OleDbDataAdapter
        Dim strSQL As String

        strSQL = "SELECT IDLizenzenNews, Bezeichnung, Inhalt, Bild, Von, Bis, Aenderung, AenderungVon"
        strSQL = strSQL & " FROM staLizenzenNews"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staLizenzenNews")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staLizenzenNews")
        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

    End Function

    Private Function WriteLink() As String

        Dim myComData As OleDbCommand
        Dim myAdapClient As OleDbDataAdapter
        Dim strSQL As String

        strSQL = "SELECT IDLink, Link, IDArtikel, Ausgabedatum, Aenderungsdatum, Ausserkraftdatum"
        strSQL = strSQL & " FROM vgAppArtikelLink"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            ' The DataSet table is named vgArtikelLink although the source is vgAppArtikelLink, so
            ' any code reading this DataSet must use the shorter name.
            dsUpdate.Tables.Add("vgArtikelLink")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "vgArtikelLink")
        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads six related tables, each in its own Try block so that a failure in one does not stop
    ''' the next. Five of them also get the md5FGDCheck column, and the mapping table between
    ''' articles and groups does not.
    ''' </summary>
    Private Function WriteStruktur() As String

        Dim myComData As OleDbCommand
        Dim myAdapClient As OleDbDataAdapter
        Dim strSQL As String

        strSQL = "SELECT IDArtikel, IDArtikelgruppe, Sortierung, Bezeichnung, BezeichnungGB, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Erstelldatum, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, Ausserkraftzahl, Notifikationsnummer, Verbindlich, Verbindlichzahl, Vergriffen, Ersetzt, ErsetztDurch, vorhanden, gechecked, IDWoerterbuchProduktion, nAktiv"
        strSQL = strSQL & " FROM staAppArtikel"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppArtikel")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staAppArtikel")

            ' The column is added after Fill, so it is not part of the SELECT and holds DBNull in
            ' every row until MakeLocalMD5 writes to it; it stays DBNull when local hashing is
            ' switched off.
            dsUpdate.Tables("staAppArtikel").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))

        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

        ' This mapping table has no file-name column, so no check column is added to it.
        strSQL = "SELECT IDArtikelArtikelgruppen, IDArtikel, IDArtikelgruppe"
        strSQL &= " FROM staAppArtikelArtikelgruppen"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppArtikelArtikelgruppen")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staAppArtikelArtikelgruppen")
        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

        ' For these rows the local file name comes from KomplettDatei, which is the column
        ' MakeLocalMD5 reads for this table.
        strSQL = "SELECT IDAppProdukt, IDArtikelgruppe, IDProduktgruppenStruktur, Bezeichnung, BezeichnungGB, Ausgabedatum, Aenderungsdatum, AenderungsdatumIntern, Ausserkraftdatum, KomplettLink, KomplettDatei, KomplettExt, md5FGD, StartSeite, NullSeite, PDFSeiten, DateiDatum, vorhanden, gechecked, nAktiv"
        strSQL = strSQL & " FROM staAppProdukt"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppProdukt")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staAppProdukt")

            dsUpdate.Tables("staAppProdukt").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))

        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

        strSQL = "SELECT IDAppProduktArtikel, IDAppProdukt, IDArtikel, Sortierung, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, nAktiv"
        strSQL = strSQL & " FROM staAppProduktArtikel"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppProduktArtikel")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staAppProduktArtikel")

            dsUpdate.Tables("staAppProduktArtikel").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))

        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

        ' For version rows the file name is read from DateiDatei rather than from an ArtikelDatei
        ' column.
        strSQL = "SELECT IDAppProduktVersion, IDArtikelgruppe, IDProduktgruppenStruktur, Titel, GBTitel, Versionsnummer, NummerAlt, Ausgabedatum, Aenderungsdatum, AenderungsdatumIntern, ErsetztAm, IDErsetztDurch, Ausserkraftdatum, Ausserkraftzahl, Notifikationsnummer, Verbindlich, Verbindlichzahl, DateiLink, DateiDatei, DateiExt, md5FGD, StartSeite, NullSeite, PDFSeiten, DateiDatum, vorhanden, gechecked, nAktiv"
        strSQL = strSQL & " FROM staAppProduktVersionen"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppProduktVersionen")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staAppProduktVersionen")

            dsUpdate.Tables("staAppProduktVersionen").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))

        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

        strSQL = "SELECT IDAppProduktVersionArtikel, IDAppProduktVersion, IDArtikel, Sortierung, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, nAktiv"
        strSQL = strSQL & " FROM staAppProduktVersionenArtikel"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("staAppProduktVersionenArtikel")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "staAppProduktVersionenArtikel")

            dsUpdate.Tables("staAppProduktVersionenArtikel").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))

        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same column layout as the article query, minus the administrative columns, so
    ''' MakeLocalMD5 can treat it the same way through ArtikelDatei.
    ''' </summary>
    Private Function WriteAktuellStrasse() As String

        Dim myComData As OleDbCommand
        Dim myAdapClient As OleDbDataAdapter
        Dim strSQL As String

        strSQL = "SELECT IDArtikel, IDArtikelgruppe, Sortierung, Bezeichnung, BezeichnungGB, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, vorhanden, gechecked, nAktiv"
        strSQL = strSQL & " FROM pubRENBEDORAktuellStrasse"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("pubRENBEDORAktuellStrasse")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "pubRENBEDORAktuellStrasse")

            dsUpdate.Tables("pubRENBEDORAktuellStrasse").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))

        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Mirrors WriteAktuellStrasse for the second source, including the added md5FGDCheck column.
    ''' </summary>
    Private Function WriteAktuellSchiene() As String

        Dim myComData As OleDbCommand
        Dim myAdapClient As OleDbDataAdapter
        Dim strSQL As String

        strSQL = "SELECT IDArtikel, IDArtikelgruppe, Sortierung, Bezeichnung, BezeichnungGB, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, vorhanden, gechecked, nAktiv"
        strSQL = strSQL & " FROM pubRENBEDORAktuellSchiene"

        myComData = New OleDbCommand(strSQL, myConnData)

        Try
            dsUpdate.Tables.Add("pubRENBEDORAktuellSchiene")
            myAdapClient = New OleDbDataAdapter(myComData)
            myAdapClient.Fill(dsUpdate, "pubRENBEDORAktuellSchiene")
            dsUpdate.Tables("pubRENBEDORAktuellSchiene").Columns.Add("md5FGDCheck", System.Type.GetType("System.String"))
        Catch ex As Exception
        Finally
            myAdapClient.Dispose()
            myComData.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs one pass per table for the seven tables that carry md5FGDCheck. Each pass reads the
    ''' row's file name, resolves it under strSYSDBPfad, and stores the value returned by
    ''' modMD5.MD5FileHash, or an empty string if the name is DBNull or empty or the file does not
    ''' exist. One Try block covers all passes, so an exception in any pass ends the whole routine,
    ''' and the tables after it keep DBNull in md5FGDCheck.
    ''' </summary>
    Private Sub MakeLocalMD5()

        Dim drProgramm As DataRow

        Dim strMD5 As String
        Dim strKomplettDatei As String

        Try

            ' Article rows name their file in ArtikelDatei.
            For Each drProgramm In dsUpdate.Tables("staAppArtikel").Rows

                strMD5 = ""
                strKomplettDatei = ""

                ' A DBNull name is treated like an empty one, so the row falls through to the
                ' empty-string branch below.
                If IsDBNull(drProgramm.Item("ArtikelDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("ArtikelDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    ' The path is strSYSDBPfad, a backslash, and the stored name. For example,
                    ' "C:\Ablage" and "a.pdf" give "C:\Ablage\a.pdf"; a name that already starts
                    ' with a backslash would produce a doubled separator.
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        ' A missing file gets an empty string rather than DBNull, so after a
                        ' completed pass every row holds a string in this column.
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            ' Accepting the changes marks the rows Unchanged again, so the computed column does
            ' not show up as pending edits in GetChanges or a later adapter update.
            dsUpdate.Tables("staAppArtikel").AcceptChanges()

            ' Product rows read their file name from KomplettDatei instead of ArtikelDatei.
            For Each drProgramm In dsUpdate.Tables("staAppProdukt").Rows

                strMD5 = ""
                strKomplettDatei = ""

                If IsDBNull(drProgramm.Item("KomplettDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("KomplettDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            dsUpdate.Tables("staAppProdukt").AcceptChanges()

            ' Product-article rows use ArtikelDatei, following the same empty, missing and present
            ' cases as the article pass.
            For Each drProgramm In dsUpdate.Tables("staAppProduktArtikel").Rows

                strMD5 = ""
                strKomplettDatei = ""

                If IsDBNull(drProgramm.Item("ArtikelDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("ArtikelDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            dsUpdate.Tables("staAppProduktArtikel").AcceptChanges()

            ' Version rows read their file name from DateiDatei.
            For Each drProgramm In dsUpdate.Tables("staAppProduktVersionen").Rows

                strMD5 = ""
                strKomplettDatei = ""

                If IsDBNull(drProgramm.Item("DateiDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("DateiDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            dsUpdate.Tables("staAppProduktVersionen").AcceptChanges()

            ' Version-article rows use ArtikelDatei.
            For Each drProgramm In dsUpdate.Tables("staAppProduktVersionenArtikel").Rows

                strMD5 = ""
                strKomplettDatei = ""

                If IsDBNull(drProgramm.Item("ArtikelDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("ArtikelDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            dsUpdate.Tables("staAppProduktVersionenArtikel").AcceptChanges()

            ','''''''''''''''''''''''''''''''''''''''''''''''''''
            ', Pubs
            ','''''''''''''''''''''''''''''''''''''''''''''''''''

            For Each drProgramm In dsUpdate.Tables("pubRENBEDORAktuellStrasse").Rows

                ' The two sources loaded by WriteAktuellStrasse and WriteAktuellSchiene are
                ' handled exactly like the article rows, through ArtikelDatei.
                strMD5 = ""
                strKomplettDatei = ""

                If IsDBNull(drProgramm.Item("ArtikelDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("ArtikelDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            ' Accepted for the same reason as the tables above, so these hashed rows also report
            ' no pending changes.
            dsUpdate.Tables("pubRENBEDORAktuellStrasse").AcceptChanges()

            For Each drProgramm In dsUpdate.Tables("pubRENBEDORAktuellSchiene").Rows

                strMD5 = ""
                strKomplettDatei = ""

                If IsDBNull(drProgramm.Item("ArtikelDatei")) = False Then
                    strKomplettDatei = drProgramm.Item("ArtikelDatei")
                End If

                drProgramm.BeginEdit()

                If strKomplettDatei <> "" Then
                    If File.Exists(strSYSDBPfad & "\" & strKomplettDatei) Then
                        strMD5 = modMD5.MD5FileHash(strSYSDBPfad & "\" & strKomplettDatei)
                        drProgramm.Item("md5FGDCheck") = strMD5
                    Else
                        drProgramm.Item("md5FGDCheck") = ""
                    End If
                Else
                    drProgramm.Item("md5FGDCheck") = ""
                End If

                drProgramm.EndEdit()

            Next

            ' This is the last table in the pass; once its changes are accepted, every md5FGDCheck
            ' column in the DataSet holds a hash or an empty string.
            dsUpdate.Tables("pubRENBEDORAktuellSchiene").AcceptChanges()

        Catch ex As Exception
        End Try
    End Sub

End Module
