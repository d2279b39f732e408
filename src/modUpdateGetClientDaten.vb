' Loads the data a client needs for an update into a DataSet supplied by the caller, and can
' optionally stamp each row that names a file with the MD5 of the matching local file.
' GetUpdateClientDaten opens one OleDb connection and stores it and the DataSet in module fields.
' It then calls the Write routines in a fixed order, and each of them runs one or more SELECTs and
' fills a DataTable named after its source. Most product-group tables are limited to the given
' product group, while the product group, news, link and Aktuell lists are read in full. After the
' connection is closed, MakeLocalMD5 walks the filled tables and writes hashes into an extra
' md5FGDCheck column that the Write routines add after each fill.
Imports System.Data.OleDb
Module modUpdateGetClientDaten
    ''' <summary>
    ''' Every Write routine uses this connection. Only GetUpdateClientDaten creates and opens it, so
    ''' the Write routines work only between its Open and Close calls.
    ''' </summary>
    Dim myConnData As OleDbConnection
    ''' <summary>
    ''' Holds a reference to the caller's DataSet object, not a copy, so the tables the Write
    ''' routines add end up in dsClientDaten. MakeLocalMD5 reads the same tables back through this
    ''' field.
    ''' </summary>
    Dim dsUpdate As DataSet
    ''' <summary>
    ''' Returns True once every load has been attempted, and False only when the connection cannot
    ''' be opened. Each load swallows its own errors, so True does not mean that every table was
    ''' filled. When bolNurInhalt is True the hashing step is skipped; otherwise hashing also
    ''' depends on the global flag bolMakeMD5Lokal.
    ''' </summary>
    Public Function GetUpdateClientDaten(ByRef dsClientDaten As DataSet, ByVal strIDProduktgruppe As String, ByVal bolNurInhalt As Boolean) As Boolean
        Try
            myConnData = New OleDbConnection(strConnectionRead)
            myConnData.Open()
        Catch ex As Exception
            ' Leaves with the default result False, before any table is added to the DataSet.
            Exit Function
        End Try

        dsUpdate = dsClientDaten

        ' No call reads another call's results, but MakeLocalMD5 below relies on the tables and
        ' md5FGDCheck columns created here. The caller's DataSet should not yet hold tables with
        ' these names, because DataTableCollection.Add rejects a duplicate name.
        WriteProduktgruppe()
        WriteNews()
        WriteLink()
        ' Only these three loads use the product-group id; the others ignore it.
        WriteCDProduktion(strIDProduktgruppe)
        WriteStruktur(strIDProduktgruppe)
        WriteArtikelgruppe(strIDProduktgruppe)
        WriteAktuellStrasse()
        WriteAktuellSchiene()

        ' The connection is closed before hashing because MakeLocalMD5 only reads local files and
        ' the in-memory tables.
        myConnData.Close()
        myConnData.Dispose()

        If Not bolNurInhalt Then
            If bolMakeMD5Lokal Then
                MakeLocalMD5()
            End If
        End If

        GetUpdateClientDaten = True

    End Function
    ''' <summary>
    ''' Reads every product group into the vgProduktgruppe table, sorted by Bezeichnung. No filter
    ''' is applied, even when a group id was passed to GetUpdateClientDaten.
    ''' </summary>
    Private Function WriteProduktgruppe() As String

        Dim strSQLProduktgruppe As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLProduktgruppe = "SELECT IDProduktgruppe, IDINTProduktgruppe, Bezeichnung, Langtext, Sortierung, IDBaumArt, CD, Intern, SortierungArtikelgruppen, NurArtikelgruppen, Stichtag, nAktiv, Locked, Aenderung, AenderungVon"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM vgProduktgruppe"
        strSQLProduktgruppe = strSQLProduktgruppe + " ORDER BY Bezeichnung"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)

        Try
            ' The empty table is added first so that Fill writes into it by name. If Fill then
            ' fails, the empty table stays in the DataSet.
            dsUpdate.Tables.Add("vgProduktgruppe")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "vgProduktgruppe")

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Reads all rows of staLizenzenNews, unfiltered and unsorted, into a table of the same name.
    ''' </summary>
    Private Function WriteNews() As String

        Dim strSQLProduktgruppe As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLProduktgruppe = "SELECT IDLizenzenNews, Bezeichnung, Inhalt, Bild, Von, Bis, Aenderung, AenderungVon"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staLizenzenNews"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)

        Try
            dsUpdate.Tables.Add("staLizenzenNews")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staLizenzenNews")

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reads every article link from vgArtikelLink into a table of that name, with no group filter.
    ''' </summary>
    Private Function WriteLink() As String

        Dim strSQLProduktgruppe As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLProduktgruppe = "SELECT IDLink, Link, IDArtikel, Ausgabedatum, Aenderungsdatum, Ausserkraftdatum"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM vgArtikelLink"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)

        Try
            dsUpdate.Tables.Add("vgArtikelLink")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "vgArtikelLink")

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Here the group filter is optional, unlike in the structure loads. With an empty id, or
    ''' Nothing (which VB's &lt;&gt; treats like an empty string), both the WHERE clause and the
    ''' parameter are left out and every CD production row is read. For example, the id "7" gives
    ''' "... WHERE IDProduktgruppe = ?" with "7" bound to it.
    ''' </summary>
    Private Function WriteCDProduktion(ByVal strIDProduktgruppe As String) As String

        Dim strSQLProduktgruppe As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLProduktgruppe = "SELECT IDCDProduktion, IDProduktgruppe, Bezeichnung, InhaltLink, InhaltDatei, InhaltExt, Erstelldatum, LetztesStichdatum, Stichdatum, nAktiv"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staCDProduktion"
        If strIDProduktgruppe <> "" Then
            strSQLProduktgruppe = strSQLProduktgruppe + " WHERE IDProduktgruppe = ?"
        End If

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        If strIDProduktgruppe <> "" Then
            ' OleDb binds ? placeholders by position, not by the name given here, so this single
            ' parameter fills the single ?.
            objCommand.Parameters.AddWithValue("@IDProduktgruppe", strIDProduktgruppe)
        End If

        Try
            dsUpdate.Tables.Add("staCDProduktion")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staCDProduktion")
            ' The string column is added after the fill, so every row starts with DBNull in
            ' md5FGDCheck. MakeLocalMD5 does not visit this table, so the value stays DBNull in
            ' this module.
            dsUpdate.Tables("staCDProduktion").Columns.Add("md5FGDCheck", Type.GetType("System.String"))

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Fills four related tables for one product group: the structure nodes, their exceptions, the
    ''' versions attached to those nodes and the articles of those versions. Each query runs in its
    ''' own Try, so a failed query does not stop the next one. The last two reach the group through
    ''' joins on IDProduktgruppenStruktur, so they cover exactly the versions and version articles
    ''' of the structure rows read first.
    ''' </summary>
    Private Function WriteStruktur(ByVal strIDProduktgruppe As String) As String

        Dim strSQLProduktgruppe As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLProduktgruppe = "SELECT IDProduktgruppenStruktur, IDProduktgruppenStrukturParent, IDProduktgruppe, KK, UU, RR, NUMMER, NUMMERAlt, IDArt, Titel, GBTitel, Ausgabedatum, Ausserkraftdatum, Umbruch, nAnzeigen, nAktiv, Sortierung"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staProduktgruppenstruktur"
        strSQLProduktgruppe = strSQLProduktgruppe + " WHERE IDProduktgruppe = ?"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        ' If() turns Nothing into an empty string, so a missing id is sent as "" and the filter is
        ' kept rather than dropped, as WriteCDProduktion would do.
        objCommand.Parameters.AddWithValue("@IDProduktgruppe", If(strIDProduktgruppe, ""))

        Try
            dsUpdate.Tables.Add("staProduktgruppenstruktur")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staProduktgruppenstruktur")

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

        ' Exceptions are filtered directly on their own IDProduktgruppe column with the same id.
        strSQLProduktgruppe = "SELECT IDProduktgruppenStrukturAusnahmen, IDProduktgruppenStruktur, IDProduktgruppe, KK, UU, RR, NUMMER, IDArt, Titel, BeschreibungRTF, Ausgabedatum, Aenderungsdatum, ErsetztAm, Ausserkraftdatum, nAnzeigen, nAktiv"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staProduktgruppenstrukturAusnahmen"
        strSQLProduktgruppe = strSQLProduktgruppe + " WHERE IDProduktgruppe = ?"

        ' A new command is built for each query, because the previous one was disposed in its
        ' Finally block.
        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        objCommand.Parameters.AddWithValue("@IDProduktgruppe", If(strIDProduktgruppe, ""))

        Try
            dsUpdate.Tables.Add("staProduktgruppenstrukturAusnahmen")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staProduktgruppenstrukturAusnahmen")

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

        ' Versions have no group column of their own, so the group filter is applied through the
        ' join to the structure table.
        strSQLProduktgruppe = "SELECT staProduktVersionen.IDProduktVersion, staProduktVersionen.IDProduktgruppenStruktur, staProduktVersionen.Titel, staProduktVersionen.GBTitel, staProduktVersionen.Versionsnummer, staProduktVersionen.NummerAlt, staProduktVersionen.Ausgabedatum, staProduktVersionen.Aenderungsdatum, staProduktVersionen.AenderungsdatumIntern, staProduktVersionen.ErsetztAm, staProduktVersionen.IDErsetztDurch, staProduktVersionen.Ausserkraftdatum, staProduktVersionen.Ausserkraftzahl, staProduktVersionen.Notifikationsnummer, staProduktVersionen.Verbindlich, staProduktVersionen.Verbindlichdatum, staProduktVersionen.Verbindlichzahl, staProduktVersionen.DateiLink, staProduktVersionen.DateiDatei, staProduktVersionen.DateiExt, staProduktVersionen.md5FGD, staProduktVersionen.StartSeite, staProduktVersionen.NullSeite, staProduktVersionen.PDFSeiten, staProduktVersionen.DateiDatum, staProduktVersionen.vorhanden, staProduktVersionen.gechecked, staProduktVersionen.nAktiv"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staProduktVersionen INNER JOIN staProduktgruppenstruktur ON staProduktVersionen.IDProduktgruppenStruktur = staProduktgruppenstruktur.IDProduktgruppenStruktur"
        strSQLProduktgruppe = strSQLProduktgruppe + " WHERE staProduktgruppenstruktur.IDProduktgruppe = ?"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        objCommand.Parameters.AddWithValue("@IDProduktgruppe", If(strIDProduktgruppe, ""))

        Try
            dsUpdate.Tables.Add("staProduktVersionen")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staProduktVersionen")
            ' The md5FGDCheck column is added only if Fill succeeds. MakeLocalMD5 later fills it
            ' for every version row, whatever the file extension.
            dsUpdate.Tables("staProduktVersionen").Columns.Add("md5FGDCheck", Type.GetType("System.String"))

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try
        ' Two joins lead from version article to version to structure node, so the group filter on
        ' the structure node selects the articles.
        strSQLProduktgruppe = "SELECT staProduktVersionenArtikel.IDProduktArtikel, staProduktVersionenArtikel.IDProduktVersion, staProduktVersionenArtikel.IDArtikel, staProduktVersionenArtikel.Sortierung, staProduktVersionenArtikel.ArtikelLink, staProduktVersionenArtikel.ArtikelDatei, staProduktVersionenArtikel.ArtikelExt, staProduktVersionenArtikel.md5FGD, staProduktVersionenArtikel.StartSeite, staProduktVersionenArtikel.NullSeite, staProduktVersionenArtikel.PDFSeiten, staProduktVersionenArtikel.Ausgabedatum, staProduktVersionenArtikel.AenderungsdatumIntern, staProduktVersionenArtikel.Ausserkraftdatum"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM (staProduktVersionenArtikel INNER JOIN staProduktVersionen ON staProduktVersionenArtikel.IDProduktVersion = staProduktVersionen.IDProduktVersion) INNER JOIN staProduktgruppenstruktur ON staProduktVersionen.IDProduktgruppenStruktur = staProduktgruppenstruktur.IDProduktgruppenStruktur"
        strSQLProduktgruppe = strSQLProduktgruppe + " WHERE staProduktgruppenstruktur.IDProduktgruppe = ?"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        objCommand.Parameters.AddWithValue("@IDProduktgruppe", If(strIDProduktgruppe, ""))

        Try
            dsUpdate.Tables.Add("staProduktVersionenArtikel")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staProduktVersionenArtikel")
            dsUpdate.Tables("staProduktVersionenArtikel").Columns.Add("md5FGDCheck", Type.GetType("System.String"))

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Fills the article groups of one product group and the articles assigned to them, each in its
    ''' own Try. As in WriteStruktur, a Nothing id is sent as an empty string.
    ''' </summary>
    Private Function WriteArtikelgruppe(ByVal strIDProduktgruppe As String) As String

        Dim strSQLProduktgruppe As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLProduktgruppe = "SELECT IDArtikelgruppe, IDArtikelgruppeParent, IDProduktgruppe, Bezeichnung, Langtext, CD, OrdnungDESC, Sortierung, nAktiv"
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staProduktgruppenArtikelgruppen"
        strSQLProduktgruppe = strSQLProduktgruppe + " WHERE IDProduktgruppe = ?"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        objCommand.Parameters.AddWithValue("@IDProduktgruppe", If(strIDProduktgruppe, ""))

        Try
            dsUpdate.Tables.Add("staProduktgruppenArtikelgruppen")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staProduktgruppenArtikelgruppen")

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

        strSQLProduktgruppe = "SELECT staProduktgruppenArtikelgruppenArtikel.IDArtikelArtikelgruppen, staProduktgruppenArtikelgruppenArtikel.IDArtikel, staProduktgruppenArtikelgruppenArtikel.IDArtikelgruppe, staProduktgruppenArtikelgruppenArtikel.Sortierung, staProduktgruppenArtikelgruppenArtikel.Bezeichnung, staProduktgruppenArtikelgruppenArtikel.BezeichnungGB, staProduktgruppenArtikelgruppenArtikel.ArtikelLink, staProduktgruppenArtikelgruppenArtikel.ArtikelDatei, staProduktgruppenArtikelgruppenArtikel.ArtikelExt, staProduktgruppenArtikelgruppenArtikel.md5FGD, staProduktgruppenArtikelgruppenArtikel.StartSeite, staProduktgruppenArtikelgruppenArtikel.NullSeite, staProduktgruppenArtikelgruppenArtikel.PDFSeiten, staProduktgruppenArtikelgruppenArtikel.Erstelldatum, staProduktgruppenArtikelgruppenArtikel.Ausgabedatum, staProduktgruppenArtikelgruppenArtikel.AenderungsdatumIntern, staProduktgruppenArtikelgruppenArtikel.Ausserkraftdatum, staProduktgruppenArtikelgruppenArtikel.Ausserkraftzahl, staProduktgruppenArtikelgruppenArtikel.Notifikationsnummer, staProduktgruppenArtikelgruppenArtikel.Verbindlich, staProduktgruppenArtikelgruppenArtikel.Verbindlichzahl, staProduktgruppenArtikelgruppenArtikel.Vergriffen, staProduktgruppenArtikelgruppenArtikel.Ersetzt, staProduktgruppenArtikelgruppenArtikel.ErsetztDurch, staProduktgruppenArtikelgruppenArtikel.vorhanden, staProduktgruppenArtikelgruppenArtikel.gechecked, staProduktgruppenArtikelgruppenArtikel.nAktiv"
        ' The articles use the same filter on their group's product group, so they belong exactly
        ' to the groups read above.
        strSQLProduktgruppe = strSQLProduktgruppe + " FROM staProduktgruppenArtikelgruppenArtikel INNER JOIN staProduktgruppenArtikelgruppen ON staProduktgruppenArtikelgruppenArtikel.IDArtikelgruppe = staProduktgruppenArtikelgruppen.IDArtikelgruppe"
        strSQLProduktgruppe = strSQLProduktgruppe + " WHERE staProduktgruppenArtikelgruppen.IDProduktgruppe = ?"

        objCommand = New OleDbCommand(strSQLProduktgruppe, myConnData)
        objCommand.Parameters.AddWithValue("@IDProduktgruppe", If(strIDProduktgruppe, ""))

        Try
            dsUpdate.Tables.Add("staProduktgruppenArtikelgruppenArtikel")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "staProduktgruppenArtikelgruppenArtikel")
            ' MakeLocalMD5 fills this column only for pdf and fgp articles; all other rows keep
            ' DBNull.
            dsUpdate.Tables("staProduktgruppenArtikelgruppenArtikel").Columns.Add("md5FGDCheck", Type.GetType("System.String"))

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Reads the whole pubRENBEDORAktuellStrasse list with no group filter, and adds the
    ''' md5FGDCheck column that MakeLocalMD5 fills for every row.
    ''' </summary>
    Private Function WriteAktuellStrasse() As String

        Dim strSQLAktuellStrasse As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLAktuellStrasse = "SELECT IDArtikel, IDArtikelgruppe, Sortierung, Bezeichnung, BezeichnungGB, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, vorhanden, gechecked, nAktiv"
        strSQLAktuellStrasse = strSQLAktuellStrasse + " FROM pubRENBEDORAktuellStrasse"

        objCommand = New OleDbCommand(strSQLAktuellStrasse, myConnData)

        Try
            dsUpdate.Tables.Add("pubRENBEDORAktuellStrasse")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "pubRENBEDORAktuellStrasse")
            dsUpdate.Tables("pubRENBEDORAktuellStrasse").Columns.Add("md5FGDCheck", Type.GetType("System.String"))

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Works like WriteAktuellStrasse, but on pubRENBEDORAktuellSchiene. The column lists match, so
    ''' both tables have the same shape.
    ''' </summary>
    Private Function WriteAktuellSchiene() As String

        Dim strSQLAktuellSchiene As String
        Dim objCommand As OleDbCommand
        Dim objDataAdapter As OleDbDataAdapter

        strSQLAktuellSchiene = "SELECT IDArtikel, IDArtikelgruppe, Sortierung, Bezeichnung, BezeichnungGB, ArtikelLink, ArtikelDatei, ArtikelExt, md5FGD, StartSeite, NullSeite, PDFSeiten, Ausgabedatum, AenderungsdatumIntern, Ausserkraftdatum, vorhanden, gechecked, nAktiv"
        strSQLAktuellSchiene = strSQLAktuellSchiene + " FROM pubRENBEDORAktuellSchiene"

        objCommand = New OleDbCommand(strSQLAktuellSchiene, myConnData)

        Try
            dsUpdate.Tables.Add("pubRENBEDORAktuellSchiene")
            objDataAdapter = New OleDbDataAdapter(objCommand)
            objDataAdapter.Fill(dsUpdate, "pubRENBEDORAktuellSchiene")
            dsUpdate.Tables("pubRENBEDORAktuellSchiene").Columns.Add("md5FGDCheck", Type.GetType("System.String"))

        Catch ex As Exception

        Finally
            objDataAdapter.Dispose()
            objCommand.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Sets md5FGDCheck to the MD5 of the file each row names, looked up under strSYSDBPfad, or to
    ''' "" when the row names no file or the file is missing. The five tables are walked in turn
    ''' inside one Try. An exception in any of them, for instance a missing table or column after a
    ''' failed load, ends the method and leaves the remaining tables unhashed.
    ''' </summary>
    Private Sub MakeLocalMD5()

        Dim dr As DataRow

        Dim strMD5 As String

        Dim strFile As String

        Try
            For Each dr In dsUpdate.Tables("staProduktVersionen").Rows
                strMD5 = ""
                strFile = ""
                ' For versions, the file name comes from DateiDatei. The article tables use
                ' ArtikelDatei instead.
                If Not IsDBNull(dr("DateiDatei")) Then
                    strFile = CStr(dr("DateiDatei"))
                End If
                dr.BeginEdit()

                If strFile <> "" Then
                    ' The path is built as folder, backslash and file name: the folder D:\db with
                    ' DateiDatei v1.pdf gives D:\db\v1.pdf. A hash is computed only if that exact
                    ' file exists.
                    If IO.File.Exists(strSYSDBPfad & "\" & strFile) Then
                        strMD5 = MD5FileHash(strSYSDBPfad & "\" & strFile)
                        dr("md5FGDCheck") = strMD5
                    Else
                        dr("md5FGDCheck") = ""
                    End If
                Else
                    dr("md5FGDCheck") = ""
                End If
                dr.EndEdit()

            Next
            ' AcceptChanges marks the edited rows Unchanged again, so the computed hashes do not
            ' appear as pending changes in HasChanges or GetChanges.
            dsUpdate.Tables("staProduktVersionen").AcceptChanges()

            For Each dr In dsUpdate.Tables("staProduktVersionenArtikel").Rows
                strMD5 = ""
                strFile = ""
                If Not IsDBNull(dr("ArtikelDatei")) Then
                    strFile = CStr(dr("ArtikelDatei"))
                End If
                ' Only "pdf" and "fgp" articles are hashed here. Rows with no or any other
                ' extension keep md5FGDCheck as DBNull, not "".
                If Not IsDBNull(dr("ArtikelExt")) AndAlso (dr("ArtikelExt") = "pdf" Or dr("ArtikelExt") = "fgp") Then
                    dr.BeginEdit()

                    If strFile <> "" Then
                        If IO.File.Exists(strSYSDBPfad & "\" & strFile) Then
                            strMD5 = MD5FileHash(strSYSDBPfad & "\" & strFile)
                            dr("md5FGDCheck") = strMD5
                        Else
                            dr("md5FGDCheck") = ""
                        End If
                    Else
                        dr("md5FGDCheck") = ""
                    End If
                    dr.EndEdit()

                End If
            Next

            ' As with the versions, the hashes are accepted so that the table has no pending
            ' changes.
            dsUpdate.Tables("staProduktVersionenArtikel").AcceptChanges()

            For Each dr In dsUpdate.Tables("staProduktgruppenArtikelgruppenArtikel").Rows
                strMD5 = ""
                strFile = ""
                If Not IsDBNull(dr("ArtikelDatei")) Then
                    strFile = CStr(dr("ArtikelDatei"))
                End If
                ' Uses the same extension rule as the version articles, so rows with other
                ' extensions keep DBNull.
                If Not IsDBNull(dr("ArtikelExt")) AndAlso (dr("ArtikelExt") = "pdf" Or dr("ArtikelExt") = "fgp") Then
                    dr.BeginEdit()

                    If strFile <> "" Then
                        If IO.File.Exists(strSYSDBPfad & "\" & strFile) Then
                            strMD5 = MD5FileHash(strSYSDBPfad & "\" & strFile)
                            dr("md5FGDCheck") = strMD5
                        Else
                            dr("md5FGDCheck") = ""
                        End If
                    Else
                        dr("md5FGDCheck") = ""
                    End If
                    dr.EndEdit()
                End If
            Next

            dsUpdate.Tables("staProduktgruppenArtikelgruppenArtikel").AcceptChanges()

            ' The Aktuell lists hash every row regardless of ArtikelExt, as the versions do.
            For Each dr In dsUpdate.Tables("pubRENBEDORAktuellStrasse").Rows
                strMD5 = ""
                strFile = ""
                If Not IsDBNull(dr("ArtikelDatei")) Then
                    strFile = CStr(dr("ArtikelDatei"))
                End If
                dr.BeginEdit()

                If strFile <> "" Then
                    If IO.File.Exists(strSYSDBPfad & "\" & strFile) Then
                        strMD5 = MD5FileHash(strSYSDBPfad & "\" & strFile)
                        dr("md5FGDCheck") = strMD5
                    Else
                        dr("md5FGDCheck") = ""
                    End If
                Else
                    dr("md5FGDCheck") = ""
                End If

                dr.EndEdit()
            Next

            dsUpdate.Tables("pubRENBEDORAktuellStrasse").AcceptChanges()

            ' Uses the same handling as the Strasse list, reading the file name from ArtikelDatei.
            For Each dr In dsUpdate.Tables("pubRENBEDORAktuellSchiene").Rows
                strMD5 = ""
                strFile = ""
                If Not IsDBNull(dr("ArtikelDatei")) Then
                    strFile = CStr(dr("ArtikelDatei"))
                End If

                dr.BeginEdit()

                If strFile <> "" Then
                    If IO.File.Exists(strSYSDBPfad & "\" & strFile) Then
                        strMD5 = MD5FileHash(strSYSDBPfad & "\" & strFile)
                        dr("md5FGDCheck") = strMD5
                    Else
                        dr("md5FGDCheck") = ""
                    End If
                Else
                    dr("md5FGDCheck") = ""
                End If

                dr.EndEdit()
            Next
            ' This is the last table, so after this line none of the hashed tables reports pending
            ' changes.
            dsUpdate.Tables("pubRENBEDORAktuellSchiene").AcceptChanges()
        Catch ex As Exception

        End Try


    End Sub

End Module
