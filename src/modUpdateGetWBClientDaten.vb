' Builds, in a DataSet supplied by the caller, a table of the production dictionaries that the
' local article table points to. GetUpdateWBClientDaten first makes sure the dictionary database
' file exists, extracting it if needed. It then opens one connection to the article data and one
' to the dictionary data, and keeps both and the target DataSet in module fields that the private
' subs read. GetAppWBArtikel reads the article-to-dictionary links over the first connection, and
' GetWoerterbuchProduktion loads each referenced dictionary over the second. The connections must
' be open before the subs run and are closed only afterwards.
Imports System.Data.OleDb

Module modUpdateGetWBClientDaten

    Private myConnData As OleDbConnection
    Private myConnWBData As OleDbConnection
    Private dsUpdate As DataSet

    Public Function GetUpdateWBClientDaten(ByRef dsClientDaten As DataSet) As Boolean

        GetUpdateWBClientDaten = False

        If Not IO.File.Exists(IO.Path.Combine(strSYSDBPfad, "FSVWB.fgd")) Then ' muss hier extrahiert werden
            MakeExtractDB("FSVWB", strSYSDBPfad, "FSVWB.fgd")
        End If
        '----------------------------------------------------------------
        If Not IO.File.Exists(IO.Path.Combine(strSYSDBPfad, "FSVWB.fgd")) Then
            Exit Function
        End If

        '----------------------------------------------------------------
        Try
            ' If either Open fails, whichever connection was created is disposed and False is
            ' returned before the DataSet is touched.
            myConnData = New OleDbConnection(strConnectionRead)
            myConnData.Open()

            myConnWBData = New System.Data.OleDb.OleDbConnection(strConnectionWBRead)
            myConnWBData.Open()
        Catch ex As Exception
            If myConnData IsNot Nothing Then myConnData.Dispose()
            If myConnWBData IsNot Nothing Then myConnWBData.Dispose()
            Exit Function
        End Try

        '----------------------------------------------------------------
        dsUpdate = dsClientDaten
        '----------------------------------------------------------------
        GetAppWBArtikel()
        '----------------------------------------------------------------
        myConnData.Close()
        ' Closed only after all queries have run, because the subs reach both connections through
        ' the module fields.
        myConnData.Dispose()
        myConnWBData.Close()
        myConnWBData.Dispose()
        '----------------------------------------------------------------

        GetUpdateWBClientDaten = True

    End Function

    Private Sub GetAppWBArtikel()

        Dim dtArtikel As New DataTable
        Dim strSQL As String = ""

        '-----------------------------------------------------------------------------
        Dim cmdData As OleDbCommand
        Dim dadData As OleDbDataAdapter

        strSQL = "SELECT IDArtikel, IDWoerterbuchProduktion"
        strSQL &= " FROM staAppArtikel"
        strSQL &= " WHERE (IDWoerterbuchProduktion IS NOT NULL) OR (IDWoerterbuchProduktion <>'')"

        cmdData = New OleDb.OleDbCommand(strSQL, myConnData)

        Try
            dadData = New OleDb.OleDbDataAdapter(cmdData)
            dadData.Fill(dtArtikel)
        Catch ex As Exception
        Finally
            dadData.Dispose()
            cmdData.Dispose()
        End Try

        ' Tables.Add throws if the DataSet already holds a table of this name. The caller in this
        ' program passes a freshly created DataSet each time.
        dsUpdate.Tables.Add("staWoerterbuchProduktion")
        ' Runs the dictionary query once before any article so that Fill creates the table's
        ' columns from the query's schema. The primary key on the next line needs the ID column to
        ' exist.
        GetWoerterbuchProduktion("", dsUpdate.Tables("staWoerterbuchProduktion"))
        ' With the ID as key, a dictionary that several articles reference stays one row.
        dsUpdate.Tables("staWoerterbuchProduktion").PrimaryKey = New DataColumn() {dsUpdate.Tables("staWoerterbuchProduktion").Columns("IDWoerterbuchProduktion")}

        ' Runs one query per article row, all on the dictionary connection opened by
        ' GetUpdateWBClientDaten; an article whose query fails or finds nothing adds no row.
        For Each drArtikel As DataRow In dtArtikel.Rows

            GetWoerterbuchProduktion(drArtikel("IDWoerterbuchProduktion"), dsUpdate.Tables("staWoerterbuchProduktion"))

        Next

    End Sub

    Private Sub GetWoerterbuchProduktion(ByVal strIDWoerterbuchProduktion As String, ByRef dtWoerterbuchProduktion As DataTable)

        Dim strSQL As String
        '-----------------------------------------------------------------------------
        Dim cmdData As OleDbCommand
        Dim dadData As OleDbDataAdapter

        strSQL = "SELECT IDWoerterbuchProduktion, Bezeichnung, Bemerkung, Erstelldatum, Stichdatum, Aenderungsdatum, CountBegriffe, CountLink, nAktiv"
        strSQL &= " FROM staWoerterbuchProduktion"
        ' OleDb binds parameters to each ? by position, so the name given to AddWithValue is not
        ' used for matching; only the order of the parameters counts.
        strSQL &= " WHERE IDWoerterbuchProduktion = ?"

        cmdData = New OleDb.OleDbCommand(strSQL, myConnWBData)
        cmdData.Parameters.AddWithValue("@IDWoerterbuchProduktion", strIDWoerterbuchProduktion)

        Try
            dadData = New OleDb.OleDbDataAdapter(cmdData)
            ' Fill adds to the table passed in, or merges into it once a key is set, so repeated
            ' calls accumulate rows. Exceptions are caught and ignored, which leaves the table as
            ' it was.
            dadData.Fill(dtWoerterbuchProduktion)
        Catch ex As Exception
        Finally
            dadData.Dispose()
            cmdData.Dispose()
        End Try

    End Sub



End Module
