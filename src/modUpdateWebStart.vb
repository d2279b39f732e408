''' <summary>
''' Runs the online update for every license stored in the local database and pulls new data from
''' the RENBEDOR web service. UpdateWebStart reads product-group licenses and single-app licenses,
''' checks each one against this machine's ID, and then hands each row to GetWebdatenAbo or
''' GetWebdatenEinzel. GetWebdatenEinzel also calls GetWebdatenWB for dictionary data on the same
''' service object. Every step prepends a timestamped line to one shared ByRef log string, so the
''' newest message comes first. Server sessions open with UpdateStart and close with UpdateEnde,
''' which carries an encrypted "JA", "NEIN" or "LEER" status.
''' </summary>
Module modUpdateWebStart
    ''' <summary>
    ''' Result of one web update run. Callers in this module read only bolNeueDaten; nothing here
    ''' sets strMeldung, so it keeps its default value.
    ''' </summary>
    Private Structure Aktivierung
        Public bolNeueDaten As Boolean
        Public strMeldung As String
    End Structure

    ''' <summary>
    ''' Returns False only if the local database cannot be opened or the two license queries throw.
    ''' In both cases strMeldung is overwritten with the error instead of having it prepended. In
    ''' every other case it returns True, even when single licenses failed; their messages are
    ''' collected in strMeldung. bolNeueDaten becomes True when any product-group or single-license
    ''' update reports written data.
    ''' </summary>
    Function UpdateWebStart(ByRef strMeldung As String, ByRef bolNeueDaten As Boolean) As Boolean
        Dim dcnIntern As OleDb.OleDbConnection
        Dim ocmLizApp As OleDb.OleDbCommand
        Dim odaLizApp As OleDb.OleDbDataAdapter

        Dim rowlizenz As DataRow
        Dim collizenz As DataColumn

        Dim tblLizenz As DataTable
        Dim tblAppLizenz As DataTable
        Dim bolNext As Boolean
        Dim strSQL As String
        Dim bolOK As Boolean = False

        Try
            ' Reads with the shared strConnectionRead. The connection is closed again before any
            ' web call, so it is not held open during network traffic.
            dcnIntern = New OleDb.OleDbConnection(strConnectionRead)
            dcnIntern.Open()
        Catch ex As Exception
            strMeldung = Now & " Datenverzeichnis konnte nicht geöffnet werden!" & vbNewLine
            Exit Function
        End Try

        ' Reset only after the connection opened; on an open failure the caller's value is left as
        ' it was.
        bolNeueDaten = False
        tblLizenz = New DataTable
        tblAppLizenz = New DataTable

        Try
            ' Lizenzdaten holen
            strSQL = "SELECT vgProduktgruppe.IDProduktgruppe, vgProduktgruppe.IDINTProduktgruppe, vgProduktgruppe.Bezeichnung, staLizenzen.IDLizenzen, staLizenzen.Name, staLizenzen.Ort, staLizenzen.Lizenznummer, staLizenzen.Lizenzkey, staLizenzen.Registrierung, staLizenzen.Freischaltung, staLizenzen.LizenzkeyZusatz, staLizenzen.IDLizenzart"
            strSQL += " FROM vgProduktgruppe LEFT JOIN staLizenzen ON vgProduktgruppe.IDINTProduktgruppe = staLizenzen.IDINTProduktgruppe"
            strSQL += " ORDER BY staLizenzen.IDINTProduktgruppe, staLizenzen.IDLizenzen"

            ocmLizApp = New OleDb.OleDbCommand(strSQL, dcnIntern)
            odaLizApp = New OleDb.OleDbDataAdapter(ocmLizApp)

            odaLizApp.Fill(tblLizenz)

            odaLizApp.Dispose()
            ocmLizApp.Dispose()

            ' NULL Felder löschen
            For Each rowlizenz In tblLizenz.Rows
                rowlizenz.BeginEdit()

                For Each collizenz In tblLizenz.Columns
                    ' Matching uses Caption, which equals the column name here because Fill does
                    ' not set captions.
                    Select Case collizenz.Caption
                        Case "Registrierung"
                            bolNext = True
                        Case "Freischaltung"
                            bolNext = True
                        Case "LizenzkeyZusatz"
                            bolNext = True
                        Case Else
                            bolNext = False
                    End Select

                    If bolNext Then
                        If IsDBNull(rowlizenz.Item(collizenz.Caption)) Then
                            rowlizenz.Item(collizenz.Caption) = ""
                        End If
                    End If
                Next

                rowlizenz.EndEdit()
            Next

            ' The view sort does not change the order of Rows; the later loop sorts again through
            ' Select.
            tblLizenz.DefaultView.Sort = "IDINTProduktgruppe"

            ' Daten aus der Tabelle staAppLizenzen holen
            strSQL = "SELECT IDAppLizenzen, AppLizenznummer, Name, Ort, Lizenzkey, Registrierung, Freischaltung, FreischaltungAm, IDLizenzart, IDINTApplication"
            strSQL += " FROM staAppLizenzen"
            strSQL += " ORDER BY AppLizenznummer"

            ocmLizApp = New OleDb.OleDbCommand(strSQL, dcnIntern)
            odaLizApp = New OleDb.OleDbDataAdapter(ocmLizApp)

            odaLizApp.Fill(tblAppLizenz)

            ' NULL Felder löschen
            For Each rowlizenz In tblAppLizenz.Rows
                rowlizenz.BeginEdit()

                For Each collizenz In tblAppLizenz.Columns
                    Select Case collizenz.Caption
                        Case "Registrierung"
                            bolNext = True
                        Case "Freischaltung"
                            bolNext = True
                        Case Else
                            bolNext = False
                    End Select

                    If bolNext Then
                        If IsDBNull(rowlizenz.Item(collizenz.Caption)) Then
                            rowlizenz.Item(collizenz.Caption) = ""
                        End If
                    End If
                Next

                rowlizenz.EndEdit()
            Next

            tblAppLizenz.DefaultView.Sort = "AppLizenznummer"

            odaLizApp.Dispose()
            ocmLizApp.Dispose()

        Catch ex As Exception
            ' A failed query replaces the log with the exception text, closes the connection and
            ' returns False. The Finally block still runs before the exit.
            strMeldung = Now & " " & ex.Message & vbNewLine
            dcnIntern.Close()
            dcnIntern.Dispose()
            Exit Function
        Finally
            odaLizApp.Dispose()
            ocmLizApp.Dispose()
        End Try

        dcnIntern.Close()
        dcnIntern.Dispose()

        ' Stored in the shared strSYSMachineID. It is compared through CLng with the license's
        ' hardware number, so it must be numeric text or the comparison throws.
        strSYSMachineID = GetMachineID()

        Dim nArray As DataRow()

        ' An empty filter returns all rows, here ordered by IDINTProduktgruppe.
        nArray = tblLizenz.Select("", "IDINTProduktgruppe")

        For Each rowlizenz In nArray
            Dim bolGueltig As Boolean
            Dim intAktivierung As Aktivierung
            Dim datLetztesStichdatum As DateTime

            bolGueltig = False

            ' Only rows with a non-empty key are evaluated. Product groups without a license keep
            ' bolGueltig False and are still queried below in content-only mode.
            If Not IsDBNull(rowlizenz("Lizenzkey")) Then
                If rowlizenz("Lizenzkey") <> "" Then
                    Dim deag As LizenzDetail

                    deag = GetLizenzGesamtDetail(rowlizenz("Name"), rowlizenz("Ort"), rowlizenz("Lizenzkey"), rowlizenz("Registrierung"), rowlizenz("Freischaltung"), rowlizenz("LizenzkeyZusatz"))

                    If deag.strMeldung = "" Then
                        If deag.bolGueltig Then
                            ' Only Lizenzart values 3, 4, 7 or 8 are tied to a hardware number. A
                            ' valid license of any other kind stays not gueltig, adds no message
                            ' and also goes the content-only way.
                            If deag.intLizenzart = 3 Or deag.intLizenzart = 4 Or deag.intLizenzart = 7 Or deag.intLizenzart = 8 Then
                                If deag.intHDNrGesamt = CLng(strSYSMachineID) Then
                                    bolGueltig = True
                                    ' Set just before this row's full update, so GetWebdatenAbo
                                    ' sees the expiry of the license it is processing. Rows that
                                    ' are not gueltig leave it unchanged, but they skip the
                                    ' reactivation check that reads it.
                                    datPUBLizenzStichtag = deag.datGueltigBis
                                Else
                                    ' Messages are prepended with a blank line, so the finished
                                    ' log reads newest first.
                                    strMeldung = Now & " Rechner nicht mit Lizenz konform" & vbNewLine & vbNewLine & strMeldung
                                End If
                            End If
                        Else
                            strMeldung = Now & " Lizenzart ungültig" & vbNewLine & vbNewLine & strMeldung
                        End If
                    Else
                        strMeldung = Now & " " & deag.strMeldung & vbNewLine & vbNewLine & strMeldung
                    End If
                End If
            End If

            Dim datStichdatum As DateTime

            ' Default window from the last cut-off date up to now. In the licensed path,
            ' CheckLizenz can replace both dates with server values.
            datStichdatum = Now()
            datLetztesStichdatum = GetLetzterStichtag(Now)
            strMeldung = Now & " Update der Produktgruppe: " & rowlizenz("Bezeichnung") & vbNewLine & vbNewLine & strMeldung

            If bolGueltig Then
                ' Updates aus dem Internet holen
                intAktivierung = GetWebdatenAbo(strMeldung, strSYSMachineID, rowlizenz("IDProduktgruppe"), datStichdatum, datLetztesStichdatum, rowlizenz("Name"), rowlizenz("Ort"), rowlizenz("Lizenzkey"), rowlizenz("Registrierung"), rowlizenz("Freischaltung"), rowlizenz("LizenzkeyZusatz"), False)
                If intAktivierung.bolNeueDaten Then
                    bolNeueDaten = True
                    ' Lizenz lastupdate datum setzen
                    SetDBLastUpdateDatum(rowlizenz("IDLizenzen"), Date.Now)
                End If
            Else
                ' Without a valid license, the group is still queried with fixed literal name,
                ' place and key strings and with bolNurInhalt True. GetWebdatenAbo then skips the
                ' session start and all license checks. The result is not read, so neither
                ' bolNeueDaten nor any last-update date changes here.
                intAktivierung = GetWebdatenAbo(strMeldung, strSYSMachineID, rowlizenz("IDProduktgruppe"), datStichdatum, datLetztesStichdatum, "INFO", "INFO", "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE-FFFFF", "FFFFF-AAAAA-BBBBB-CCCCC-DDDDD-EEEEE", "EEEEE-FFFFF-AAAAA-BBBBB-CCCCC-DDDDD", "", True)
            End If

            ' The closing line gets a leading newline so each product group forms its own block in
            ' the log.
            strMeldung = vbNewLine & Now & " Ende Update der Produktgruppe: " & rowlizenz("Bezeichnung") & vbNewLine & strMeldung
        Next

        'App Lizenz Einzel Updates holen
        For Each rowlizenz In tblAppLizenz.Rows
            Dim bolGueltig As Boolean
            Dim intAktivierung As Aktivierung
            Dim datLetztesStichdatum As DateTime
            Dim datStichdatum As DateTime

            bolGueltig = False

            Dim deag As AppLizenzDetail

            ' Name, Ort and Lizenzkey were not cleaned of DBNull for this table, so these values
            ' reach the call as they are stored.
            deag = GetAppLizenzGesamtDetail(rowlizenz("Name"), rowlizenz("Ort"), rowlizenz("Lizenzkey"), rowlizenz("Registrierung"), rowlizenz("Freischaltung"))

            If deag.strMeldung = "" Then
                If deag.bolGueltig Then
                    If deag.intLizenzart = 3 Or deag.intLizenzart = 4 Or deag.intLizenzart = 7 Or deag.intLizenzart = 8 Then
                        If deag.intHDNrGesamt = CLng(strSYSMachineID) Then

                            ' The window dates are computed but never passed on; GetWebdatenEinzel
                            ' takes its dates from the server.
                            datStichdatum = Now()
                            datLetztesStichdatum = GetLetzterStichtag(Now)
                            strMeldung = Now & " Update der Einzelbezugs-Lizenz: " & rowlizenz("Lizenzkey") & vbNewLine & vbNewLine & strMeldung

                            intAktivierung = GetWebdatenEinzel(strMeldung, strSYSMachineID, rowlizenz("Name"), rowlizenz("Ort"), rowlizenz("Lizenzkey"), rowlizenz("Registrierung"), rowlizenz("Freischaltung"))
                            If intAktivierung.bolNeueDaten Then
                                bolNeueDaten = True
                                ' Lizenz lastupdate datum setzen
                                SetDBLastAppUpdateDatum(rowlizenz("IDAppLizenzen"), Date.Now)
                            End If
                            strMeldung = vbNewLine & Now & " Ende Update der Einzelbezugs-Lizenz: " & rowlizenz("Lizenzkey") & vbNewLine & strMeldung
                        Else
                            strMeldung = Now & " Rechner nicht mit Lizenz konform" & vbNewLine & vbNewLine & strMeldung
                        End If
                    End If
                Else
                    strMeldung = Now & " Lizenzart ungültig" & vbNewLine & vbNewLine & strMeldung
                End If
            Else
                strMeldung = Now & " " & deag.strMeldung & vbNewLine & vbNewLine & strMeldung
            End If
        Next

        ' Reached no matter how single licenses ended; their failures show up only in strMeldung.
        bolOK = True

        tblLizenz.Dispose()
        tblAppLizenz.Dispose()

        Return bolOK
    End Function

    ''' <summary>
    ''' Runs one product-group update against the service. With bolNurInhalt False the order is
    ''' UpdateStart with client info, which yields the session id, then the software version check,
    ''' the license extra key, a reactivation if expired, CheckLizenz, UpdateServerDaten, the local
    ''' compare and the write, and UpdateEnde last. With bolNurInhalt True only the version check,
    ''' the data fetch, the compare and the write run, and strIDGUID stays "". bolNeueDaten is True
    ''' only after a "YES" compare and a finished write.
    ''' </summary>
    Private Function GetWebdatenAbo(ByRef strMeldung As String, _
                                    ByVal strLocalMachineID As String, _
                                    ByVal strLokalIDProduktgruppe As String, _
                                    ByVal datLocalStichdatum As DateTime, _
                                    ByVal datLocalLetztesStichdatum As DateTime, _
                                    ByVal strLocalName As String, _
                                    ByVal strLocalOrt As String, _
                                    ByVal strLocalLizenzkey As String, _
                                    ByVal strLocalRegistrierkey As String, _
                                    ByVal strLocalFreischaltkey As String, _
                                    ByVal strLocalLizenzkeyZusatz As String, _
                                    ByVal bolNurInhalt As Boolean) As Aktivierung
        Dim intAktivierung As Aktivierung
        Dim dsServerDaten As DataSet
        Dim dsClientInfoDaten As DataSet
        Dim aktRENBEDORService As RENBEDORService
        Dim aktUpdateDetail As UpdateWebDetail
        Dim structLizenzkeyZusatz As LizenzWebDetail
        Dim strAbgleichErgebnis As String
        Dim strIDGUID As String = ""
        Dim datStichdatum As DateTime
        Dim datLetztesStichdatum As DateTime
        Dim dblServerVersion As Double
        Dim name As String
        Dim Ort As String
        Dim Lizenzkey As String
        Dim Registrierkey As String
        Dim Freischaltkey As String
        Dim IDProduktgruppe As String
        Dim MachineID As String

        strMeldung = Now & " Updateabfrage wird gestartet" & vbNewLine & strMeldung

        ' Working copies. Freischaltkey and both dates may be replaced later by server responses
        ' before the data request.
        IDProduktgruppe = strLokalIDProduktgruppe
        datStichdatum = datLocalStichdatum
        datLetztesStichdatum = datLocalLetztesStichdatum

        name = strLocalName
        Ort = strLocalOrt
        Lizenzkey = strLocalLizenzkey
        Registrierkey = strLocalRegistrierkey
        Freischaltkey = strLocalFreischaltkey
        MachineID = strLocalMachineID
        Try
            ' Verbindung mit Internetservice RENBEDORService aufbauen
            strMeldung = Now & " Verbindung mit dem RENBEDOR Server wird aufgenommen" & vbNewLine & strMeldung
            ' Created inside Try so the Finally block disposes it on every exit, including the
            ' early Return and Exit Function.
            aktRENBEDORService = New RENBEDORService

            If Not bolNurInhalt Then
                ' Clientinformationen holen
                dsClientInfoDaten = New DataSet
                ' Two-column string table filled by MakeOperatingSystemInformation and sent to the
                ' server with UpdateStart.
                dsClientInfoDaten.Tables.Add("ClientInfo")
                dsClientInfoDaten.Tables("ClientInfo").Columns.Add("Name", Type.GetType("System.String"))
                dsClientInfoDaten.Tables("ClientInfo").Columns.Add("Inhalt", Type.GetType("System.String"))

                MakeOperatingSystemInformation(dsClientInfoDaten.Tables("ClientInfo"))

                ' Clientinformationen an den Server senden
                Dim struct As UpdateWebServStart

                struct = aktRENBEDORService.UpdateStart(name, _
                                                    Ort, _
                                                    MachineID, _
                                                    Lizenzkey, _
                                                    Registrierkey, _
                                                    Freischaltkey, _
                                                    dsClientInfoDaten)
                ' The server's session id; every later UpdateEnde call in this method reports
                ' against it.
                strIDGUID = struct.strIntern

                dsClientInfoDaten.Dispose()
            End If

            ' Auf neue Software prüfen
            dblServerVersion = aktRENBEDORService.CheckSoftware(1)
            If dblServerVersion > 0 Then
                If dblServerVersion > dblSoftwareVersion Then
                    strMeldung = Now & " Es wird eine neue Softwareversion benötigt!" & vbNewLine & strMeldung
                    aktRENBEDORService.UpdateEnde(strIDGUID, _
                                            strClientInfoEncrypt("NEIN"), _
                                            strClientInfoEncrypt(strMeldung))
                    aktRENBEDORService.Dispose()
                    Return intAktivierung
                End If
            End If

            If Not bolNurInhalt Then
                ' Lizenzkeyzusatz holen/prüfen
                structLizenzkeyZusatz = aktRENBEDORService.CheckLicenseZusatz(name, Ort, Lizenzkey)
                If structLizenzkeyZusatz.strMeldung = "" Then
                    ' Lizenkeyzusatz in tblLicenses kontrolieren/schreiben
                    If WriteLizenzZusatzUpdate(Lizenzkey, Registrierkey, structLizenzkeyZusatz.strLizenzkeyZusatz) Then
                        strLocalLizenzkeyZusatz = structLizenzkeyZusatz.strLizenzkeyZusatz
                    End If
                End If

                ' Reactivation runs when the shared expiry date set by UpdateWebStart lies in the
                ' past. The new unlock key and a fresh cut-off date apply to the following calls
                ' only if WriteLizenzUpdate reports success.
                If datPUBLizenzStichtag < Date.Now Then
                    structLizenzkeyZusatz = aktRENBEDORService.ReAktivateLicense(name, Ort, Lizenzkey, Registrierkey)
                    If structLizenzkeyZusatz.strMeldung = "" Then
                        ' Lizenz in tblLicenses kontrolieren/schreiben
                        If WriteLizenzUpdate(name, Ort, MachineID, Lizenzkey, Registrierkey, structLizenzkeyZusatz.strFreischaltkey) Then
                            Freischaltkey = structLizenzkeyZusatz.strFreischaltkey
                            datStichdatum = Now()
                        End If
                    End If
                End If

                Dim struct As CheckLizenzDetail

                ' The server confirms the license and returns the date window to use. Any message
                ' ends the session with "NEIN" and leaves through Exit Function, so the result
                ' keeps bolNeueDaten False.
                struct = aktRENBEDORService.CheckLizenz(datStichdatum, datLetztesStichdatum, name, Ort, MachineID, Lizenzkey, Registrierkey, Freischaltkey)

                If struct.strMeldung <> "" Then
                    strMeldung = Now & " Serverabfrage wurde mit der Meldung" & vbNewLine & vbNewLine & struct.strMeldung & vbNewLine & vbNewLine & "beendet!" & vbNewLine & strMeldung
                    aktRENBEDORService.UpdateEnde(strIDGUID, _
                                            strClientInfoEncrypt("NEIN"), _
                                            strClientInfoEncrypt(strMeldung))
                    Exit Function
                Else
                    datStichdatum = struct.datStichdatum
                    datLetztesStichdatum = struct.datLetztesStichdatum
                End If
            End If

            ' Updates holen
            strMeldung = Now & " Serverabfrage wird gestartet" & vbNewLine & strMeldung
            strMeldung = Now & " Updates für den Zeitraum von " & datLetztesStichdatum & " bis " & datStichdatum & vbNewLine & strMeldung

            ' Fetches the server data for this product group within the window, which is either
            ' the caller's window or the one from CheckLizenz.
            aktUpdateDetail = aktRENBEDORService.UpdateServerDaten(IDProduktgruppe, datStichdatum, datLetztesStichdatum, name, Ort, MachineID, Lizenzkey, Registrierkey, Freischaltkey)

            If aktUpdateDetail.strMeldung <> "" Then
                strMeldung = Now & " Serverabfrage wurde mit der Meldung" & vbNewLine & vbNewLine & aktUpdateDetail.strMeldung & vbNewLine & vbNewLine & "beendet!" & vbNewLine & strMeldung
                aktRENBEDORService.UpdateEnde(strIDGUID, _
                                        strClientInfoEncrypt("NEIN"), _
                                        strClientInfoEncrypt(strMeldung))
            Else
                dsServerDaten = aktUpdateDetail.dsServerDaten

                Dim dsSynchDaten As DataSet

                dsSynchDaten = New DataSet

                ' Internetupdates abgleichen
                strMeldung = Now & " Lokaler Datenabgleich wurde gestartet" & vbNewLine & strMeldung
                ' Fills dsSynchDaten with what differs from local data. Only the exact string
                ' "YES" leads to a write; any other result counts as no updates.
                strAbgleichErgebnis = MakeServerClientAbgleich(dsSynchDaten, dsServerDaten, IDProduktgruppe, datStichdatum, datLetztesStichdatum, bolNurInhalt)

                If strAbgleichErgebnis = "YES" Then
                    strMeldung = Now & " Es sind Updates verfügbar" & vbNewLine & strMeldung
                    ' Internet Updates lokal schreiben
                    strMeldung = Now & " Updates werden geschrieben" & vbNewLine & strMeldung

                    ' Receives the service and the license values as well as the synch data.
                    WriteUpdateServerClient(dsSynchDaten, _
                                            strMeldung, _
                                            aktRENBEDORService, _
                                            datStichdatum, _
                                            datLetztesStichdatum, _
                                            name, _
                                            Ort, _
                                            MachineID, _
                                            Lizenzkey, _
                                            Registrierkey, _
                                            Freischaltkey, _
                                            bolNurInhalt)

                    ' Set after the write call returns, so an exception inside the write skips it
                    ' and the result stays False.
                    intAktivierung.bolNeueDaten = True
                    strMeldung = Now & " Updatevorgang beendet" & vbNewLine & strMeldung
                    aktRENBEDORService.UpdateEnde(strIDGUID, _
                                                strClientInfoEncrypt("JA"), _
                                                strClientInfoEncrypt(strMeldung))
                Else
                    ' "LEER" tells the server that the session found nothing to update.
                    strMeldung = Now & " Es wurden keine Updates gefunden" & vbNewLine & strMeldung
                    strMeldung = Now & " Updatevorgang beendet" & vbNewLine & strMeldung
                    aktRENBEDORService.UpdateEnde(strIDGUID, _
                                                strClientInfoEncrypt("LEER"), _
                                                strClientInfoEncrypt(strMeldung))
                    aktRENBEDORService.Dispose()
                    intAktivierung.bolNeueDaten = False
                    Return intAktivierung
                End If
            End If

        Catch ex As Exception
            ' Any error in the session is prepended to the log and reported to the server with
            ' status "NEIN".
            strMeldung = Now & " Fehler " & ex.Message & vbNewLine & strMeldung
            Try
                aktRENBEDORService.UpdateEnde(strIDGUID, _
                                        strClientInfoEncrypt("NEIN"), _
                                        strClientInfoEncrypt(strMeldung))
            Finally
            End Try
        Finally
            aktRENBEDORService.Dispose()
        End Try

        ' On the paths that end here without a write, the default Aktivierung is returned, with
        ' bolNeueDaten False.
        GetWebdatenAbo = intAktivierung
    End Function

    ''' <summary>
    ''' Runs one single-license update. It always starts a session with client info, because there
    ''' is no content-only mode. It checks the license with CheckAppLizenz and fetches data with an
    ''' empty id, using the server's single cut-off date as both ends of the window. Dictionary data
    ''' through GetWebdatenWB is fetched on the same service before UpdateEnde, whether or not app
    ''' data changed. Only app data sets the returned bolNeueDaten, while dictionary updates alone
    ''' still turn the server status into "JA".
    ''' </summary>
    Private Function GetWebdatenEinzel(ByRef strMeldung As String, _
                                       ByVal strLocalMachineID As String, _
                                       ByVal strLocalName As String, _
                                       ByVal strLocalOrt As String, _
                                       ByVal strLocalLizenzkey As String, _
                                       ByVal strLocalRegistrierkey As String, _
                                       ByVal strLocalFreischaltkey As String) As Aktivierung
        Dim intAktivierung As Aktivierung
        Dim dsServerDaten As DataSet
        Dim dsClientInfoDaten As DataSet
        Dim aktRENBEDORService As RENBEDORService
        Dim aktUpdateDetail As UpdateWebDetail
        Dim strAbgleichErgebnis As String
        Dim strIDGUID As String = ""
        Dim strFileID As String
        Dim struct As CheckAppLizenzDetail
        Dim dblServerVersion As Double
        Dim name As String
        Dim Ort As String
        Dim Lizenzkey As String
        Dim Registrierkey As String
        Dim Freischaltkey As String
        Dim MachineID As String

        strMeldung = Now & " Updateabfrage wird gestartet" & vbNewLine & strMeldung

        ' The empty id is passed where GetWebdatenAbo passes a product group id.
        strFileID = ""

        name = strLocalName
        Ort = strLocalOrt
        Lizenzkey = strLocalLizenzkey
        Registrierkey = strLocalRegistrierkey
        Freischaltkey = strLocalFreischaltkey
        MachineID = strLocalMachineID
        Try
            ' Verbindung mit Internetservice RENBEDORService aufbauen
            strMeldung = Now & " Verbindung mit dem RENBEDOR Server wird aufgenommen" & vbNewLine & strMeldung
            aktRENBEDORService = New RENBEDORService

            ' Clientinformationen holen
            dsClientInfoDaten = New DataSet
            dsClientInfoDaten.Tables.Add("ClientInfo")
            dsClientInfoDaten.Tables("ClientInfo").Columns.Add("Name", Type.GetType("System.String"))
            dsClientInfoDaten.Tables("ClientInfo").Columns.Add("Inhalt", Type.GetType("System.String"))

            MakeOperatingSystemInformation(dsClientInfoDaten.Tables("ClientInfo"))

            ' Clientinformationen an den Server senden
            With aktRENBEDORService
                Dim structStart As UpdateWebServStart
                structStart = .UpdateStart(name, _
                                    Ort, _
                                    MachineID, _
                                    Lizenzkey, _
                                    Registrierkey, _
                                    Freischaltkey, _
                                    dsClientInfoDaten)
                strIDGUID = structStart.strIntern
            End With

            dsClientInfoDaten.Dispose()

            ' Auf neue Software prüfen
            dblServerVersion = aktRENBEDORService.CheckSoftware(1)
            If dblServerVersion > 0 Then
                If dblServerVersion > dblSoftwareVersion Then
                    strMeldung = Now & " Es wird eine neue Softwareversion benötigt!" & vbNewLine & strMeldung
                    aktRENBEDORService.UpdateEnde(strIDGUID, _
                                            strClientInfoEncrypt("NEIN"), _
                                            strClientInfoEncrypt(strMeldung))
                    aktRENBEDORService.Dispose()
                    ' Returns the default result, with bolNeueDaten False, after reporting "NEIN".
                    Exit Function
                End If
            End If

            ' Gives both the validity answer and the cut-off date used for the data request.
            struct = aktRENBEDORService.CheckAppLizenz(name, Ort, MachineID, Lizenzkey, Registrierkey, Freischaltkey)

            If struct.strMeldung <> "" Then
                strMeldung = Now & " Serverabfrage wurde mit der Meldung" & vbNewLine & vbNewLine & struct.strMeldung & vbNewLine & vbNewLine & "beendet!" & strMeldung
                aktRENBEDORService.UpdateEnde(strIDGUID, _
                                        strClientInfoEncrypt("NEIN"), _
                                        strClientInfoEncrypt(strMeldung))
            Else
                ' Updates holen
                strMeldung = Now & " Serverabfrage wird gestartet" & vbNewLine & strMeldung
                strMeldung = Now & " Updates werden abgeholt" & vbNewLine & strMeldung

                ' The same server date is sent as both the start and the end of the window.
                aktUpdateDetail = aktRENBEDORService.UpdateServerDaten(strFileID, struct.datStichdatum, struct.datStichdatum, name, Ort, MachineID, Lizenzkey, Registrierkey, Freischaltkey)
                If aktUpdateDetail.strMeldung <> "" Then
                    strMeldung = Now & " Serverabfrage wurde mit der Meldung" & vbNewLine & vbNewLine & aktUpdateDetail.strMeldung & vbNewLine & vbNewLine & "beendet!" & strMeldung
                    aktRENBEDORService.UpdateEnde(strIDGUID, _
                                            strClientInfoEncrypt("NEIN"), _
                                            strClientInfoEncrypt(strMeldung))
                Else
                    dsServerDaten = aktUpdateDetail.dsServerDaten

                    Dim dsSynchDaten As DataSet

                    ' Updates abgleichen
                    strMeldung = Now & " Lokaler Datenabgleich wurde gestartet" & vbNewLine & strMeldung
                    dsSynchDaten = New DataSet

                    ' Like the product-group compare, only "YES" means there is something to
                    ' write.
                    strAbgleichErgebnis = MakeAppServerClientAbgleich(dsSynchDaten, dsServerDaten)

                    If strAbgleichErgebnis = "YES" Then
                        strMeldung = Now & " Es sind Updates verfügbar" & vbNewLine & strMeldung
                        ' Updates lokal schreiben
                        strMeldung = Now & " Updates werden geschrieben" & vbNewLine & strMeldung

                        WriteUpdateAppServerClient(dsSynchDaten, _
                                                   strMeldung, _
                                                   aktRENBEDORService, _
                                                   name, _
                                                   Ort, _
                                                   MachineID, _
                                                   Lizenzkey, _
                                                   Registrierkey, _
                                                   Freischaltkey)

                        intAktivierung.bolNeueDaten = True

                        ' Bild/Wörterbuch/Standartkonfiguration updates
                        Dim intAktivierungWeb As Aktivierung
                        ' The dictionary result is not needed here, because the session status is
                        ' already "JA" because of the app data.
                        intAktivierungWeb = GetWebdatenWB(strMeldung, aktRENBEDORService, MachineID, name, Ort, Lizenzkey, Registrierkey, Freischaltkey)

                        strMeldung = Now & " Updatevorgang beendet" & vbNewLine & strMeldung
                        aktRENBEDORService.UpdateEnde(strIDGUID, _
                                                strClientInfoEncrypt("JA"), _
                                                strClientInfoEncrypt(strMeldung))
                    Else
                        ' Bild/Wörterbuch/Standartkonfiguration updates
                        Dim intAktivierungWeb As Aktivierung
                        intAktivierungWeb = GetWebdatenWB(strMeldung, aktRENBEDORService, MachineID, name, Ort, Lizenzkey, Registrierkey, Freischaltkey)
                        ' Dictionary updates alone close the session with "JA", yet the returned
                        ' bolNeueDaten stays False, so UpdateWebStart does not record a
                        ' last-update date for them.
                        If intAktivierungWeb.bolNeueDaten Then
                            strMeldung = Now & " Updatevorgang beendet" & vbNewLine & strMeldung
                            aktRENBEDORService.UpdateEnde(strIDGUID, _
                                                    strClientInfoEncrypt("JA"), _
                                                    strClientInfoEncrypt(strMeldung))
                        Else
                            strMeldung = Now & " Es wurden keine Updates gefunden" & vbNewLine & strMeldung
                            aktRENBEDORService.UpdateEnde(strIDGUID, _
                                                    strClientInfoEncrypt("LEER"), _
                                                    strClientInfoEncrypt(strMeldung))
                        End If
                        intAktivierung.bolNeueDaten = False
                    End If
                    dsSynchDaten.Dispose()
                End If
            End If
        Catch ex As Exception
            strMeldung = Now & " Fehler  " & ex.Message & vbNewLine & strMeldung
            Try
                aktRENBEDORService.UpdateEnde(strIDGUID, _
                                        strClientInfoEncrypt("NEIN"), _
                                        strClientInfoEncrypt(strMeldung))
            Finally
            End Try
        Finally
            aktRENBEDORService.Dispose()
        End Try

        GetWebdatenEinzel = intAktivierung
    End Function
    ''' <summary>
    ''' Fetches and writes dictionary, image and default configuration data inside a session that
    ''' the caller owns. It neither starts nor ends a session, and it does not dispose the service
    ''' passed in. Errors are logged and not rethrown, so the caller can still send UpdateEnde;
    ''' after an exception, bolNeueDaten is True only if the write had already finished.
    ''' </summary>
    Private Function GetWebdatenWB(ByRef strMeldung As String, _
                                   ByRef aktRENBEDORService As RENBEDORService, _
                                   ByVal strLocalMachineID As String, _
                                   ByVal strLocalName As String, _
                                   ByVal strLocalOrt As String, _
                                   ByVal strLocalLizenzkey As String, _
                                   ByVal strLocalRegistrierkey As String, _
                                   ByVal strLocalFreischaltkey As String) As Aktivierung
        Dim intAktivierung As Aktivierung
        Dim dsServerDaten As DataSet
        Dim strAbgleichErgebnis As String
        Dim name As String
        Dim Ort As String
        Dim Lizenzkey As String
        Dim Registrierkey As String
        Dim Freischaltkey As String
        Dim MachineID As String

        name = strLocalName
        Ort = strLocalOrt
        Lizenzkey = strLocalLizenzkey
        Registrierkey = strLocalRegistrierkey
        Freischaltkey = strLocalFreischaltkey
        MachineID = strLocalMachineID
        Try
            ' Updates holen
            strMeldung = Now & " Wörterbuch Serverabfrage wird gestartet" & vbNewLine & strMeldung
            strMeldung = Now & " Wörterbuch Updates werden abgeholt" & vbNewLine & strMeldung

            Dim aktUpdateWBDetail As UpdateWebDetail

            ' Empty id, both window dates set to now, and the final flag True. The server message
            ' field decides between failure and data.
            aktUpdateWBDetail = aktRENBEDORService.UpdateWBDaten("", Date.Now, Date.Now, name, Ort, MachineID, Lizenzkey, Registrierkey, Freischaltkey, True)

            If aktUpdateWBDetail.strMeldung <> "" Then
                strMeldung = Now & " Wörterbuch Serverabfrage wurde mit der Meldung" & vbNewLine & vbNewLine & aktUpdateWBDetail.strMeldung & vbNewLine & vbNewLine & "beendet!" & vbNewLine & strMeldung
            Else
                dsServerDaten = aktUpdateWBDetail.dsServerDaten

                ' Updates abgleichen
                strMeldung = Now & " Wörterbuch Lokaler Datenabgleich wurde gestartet" & vbNewLine & strMeldung
                Dim dsSynchDaten As DataSet
                dsSynchDaten = New DataSet
                ' Compares server rows with local data into dsSynchDaten; only "YES" leads to
                ' WriteUpdateWBServerClient.
                strAbgleichErgebnis = MakeWBServerClientAbgleich(dsSynchDaten, dsServerDaten)

                If strAbgleichErgebnis = "YES" Then
                    strMeldung = Now & " Es sind Wörterbuch Updates verfügbar" & vbNewLine & strMeldung
                    ' Updates lokal schreiben
                    strMeldung = Now & " Wörterbuch Updates werden geschrieben" & vbNewLine & strMeldung

                    WriteUpdateWBServerClient(dsSynchDaten, _
                                              strMeldung, _
                                              aktRENBEDORService, _
                                              MachineID, _
                                              name, _
                                              Ort, _
                                              Lizenzkey, _
                                              Registrierkey, _
                                              Freischaltkey)

                    ' Set only after the write returns without an exception.
                    intAktivierung.bolNeueDaten = True

                    strMeldung = Now & " Wörterbuch Updatevorgang beendet" & vbNewLine & strMeldung
                Else
                    strMeldung = Now & " Es wurden keine Wörterbuch Updates gefunden" & vbNewLine & strMeldung
                    intAktivierung.bolNeueDaten = False
                End If
                strMeldung = Now & " Wörterbuch Serverabfrage wird beendet" & vbNewLine & strMeldung
                dsSynchDaten.Dispose()
            End If
        Catch ex As Exception
            ' Swallowed on purpose so that GetWebdatenEinzel goes on to report the session end.
            strMeldung = Now & " Wörterbuch Updatevorgang: Fehler  " & ex.Message & vbNewLine & strMeldung
        Finally
        End Try

        GetWebdatenWB = intAktivierung
    End Function
End Module
