''' <summary>
''' Compares the server's tables with the local ones, as MakeWBServerClientAbgleich does for the
''' dictionary: for the product-group tables of GetUpdateClientDaten and the single-licence tables
''' of GetUpdateAppClientDaten. Return "YES" with the flagged rows in dsClientUp, else "NO".
''' </summary>
Module modUpdateServerClientAbgleich

    Public Function MakeServerClientAbgleich(ByRef dsClientUp As DataSet, ByRef dsServer As DataSet, ByVal strIDProduktgruppe As String, ByVal datStichdatum As DateTime, ByVal datLetztesStichdatum As DateTime, ByVal bolNurInhalt As Boolean) As String
        Dim dsClient As New DataSet

        If Not GetUpdateClientDaten(dsClient, strIDProduktgruppe, bolNurInhalt) Then
            Return "NO"
        End If
        Return MakeAbgleich(dsClientUp, dsClient, dsServer)
    End Function

    Public Function MakeAppServerClientAbgleich(ByRef dsClientUp As DataSet, ByRef dsServer As DataSet) As String
        Dim dsClient As New DataSet

        If Not GetUpdateAppClientDaten(dsClient) Then
            Return "NO"
        End If
        Return MakeAbgleich(dsClientUp, dsClient, dsServer)
    End Function

    ''' <summary>
    ''' For each local table that the server sent too, rows are matched by the table's first
    ''' column and flagged: upNeu for a server row missing locally, upDelete for a local row missing
    ''' on the server, upAenderung for these and for a row with another value in any column that
    ''' both sides have. upDownload marks new rows and rows whose local file hash (md5FGDCheck, where
    ''' one was taken) differs from the server's md5FGD; changed rows carry the server's values.
    ''' </summary>
    Private Function MakeAbgleich(ByRef dsClientUp As DataSet, ByVal dsClient As DataSet, ByVal dsServer As DataSet) As String
        Dim bolAenderungen As Boolean = False

        dsClientUp = dsClient.Clone()

        For Each dtClient As DataTable In dsClient.Tables
            If dtClient.Columns.Count = 0 OrElse dsServer Is Nothing OrElse Not dsServer.Tables.Contains(dtClient.TableName) Then
                Continue For
            End If

            Dim dtServer As DataTable = dsServer.Tables(dtClient.TableName)
            Dim strSchluessel As String = dtClient.Columns(0).ColumnName
            Dim colServerRows As New Dictionary(Of String, DataRow)
            Dim colSpalten As New List(Of String)

            For Each strFlag As String In New String() {"upAenderung", "upNeu", "upDownload", "upDelete"}
                dsClientUp.Tables(dtClient.TableName).Columns.Add(strFlag, GetType(Boolean))
            Next
            For Each dcServer As DataColumn In dtServer.Columns
                If dtClient.Columns.Contains(dcServer.ColumnName) Then
                    colSpalten.Add(dcServer.ColumnName)
                End If
            Next
            For Each drServer As DataRow In dtServer.Rows
                colServerRows(drServer(strSchluessel).ToString()) = drServer
            Next

            ' Local rows: changed, to be downloaded again, or removed on the server.
            For Each drClient As DataRow In dtClient.Rows
                Dim drServer As DataRow = Nothing
                Dim bolAenderung As Boolean = False
                Dim bolDownload As Boolean = False
                Dim bolDelete As Boolean = Not colServerRows.TryGetValue(drClient(strSchluessel).ToString(), drServer)

                If Not bolDelete Then
                    colServerRows.Remove(drClient(strSchluessel).ToString())
                    For Each strSpalte As String In colSpalten
                        If Not bolWertGleich(drClient(strSpalte), drServer(strSpalte)) Then
                            bolAenderung = True
                        End If
                    Next
                    If dtClient.Columns.Contains("md5FGDCheck") AndAlso dtServer.Columns.Contains("md5FGD") AndAlso Not IsDBNull(drClient("md5FGDCheck")) Then
                        bolDownload = Not String.Equals(CStr(drClient("md5FGDCheck")), If(TryCast(drServer("md5FGD"), String), ""), StringComparison.OrdinalIgnoreCase)
                    End If
                End If

                If bolAenderung Or bolDownload Or bolDelete Then
                    AddClientUpRow(dsClientUp.Tables(dtClient.TableName), drClient, If(bolDelete, Nothing, drServer), colSpalten, False, bolDownload, bolDelete)
                    bolAenderungen = True
                End If
            Next

            ' Server rows that have no local row.
            For Each drServer As DataRow In colServerRows.Values
                AddClientUpRow(dsClientUp.Tables(dtClient.TableName), Nothing, drServer, colSpalten, True, True, False)
                bolAenderungen = True
            Next
        Next

        If bolAenderungen Then
            Return "YES"
        End If
        Return "NO"
    End Function

    ''' <summary>
    ''' Adds a flagged row to dtClientUp: the local row's values, overwritten by the server's in the
    ''' columns that both have.
    ''' </summary>
    Private Sub AddClientUpRow(ByVal dtClientUp As DataTable, ByVal drClient As DataRow, ByVal drServer As DataRow, ByVal colSpalten As List(Of String), ByVal bolNeu As Boolean, ByVal bolDownload As Boolean, ByVal bolDelete As Boolean)
        Dim drClientUp As DataRow = dtClientUp.NewRow()

        If drClient IsNot Nothing Then
            drClientUp.ItemArray = drClient.ItemArray
        End If
        If drServer IsNot Nothing Then
            For Each strSpalte As String In colSpalten
                drClientUp(strSpalte) = drServer(strSpalte)
            Next
        End If
        drClientUp("upAenderung") = True
        drClientUp("upNeu") = bolNeu
        drClientUp("upDownload") = bolDownload
        drClientUp("upDelete") = bolDelete
        dtClientUp.Rows.Add(drClientUp)
    End Sub

    ''' <summary>
    ''' Two values are the same when both are NULL or they compare equal; NULL and a value differ.
    ''' </summary>
    Private Function bolWertGleich(ByVal objClient As Object, ByVal objServer As Object) As Boolean
        If IsDBNull(objClient) Or IsDBNull(objServer) Then
            Return IsDBNull(objClient) And IsDBNull(objServer)
        End If
        Return objClient = objServer
    End Function
End Module
