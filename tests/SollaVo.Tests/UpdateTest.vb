Imports System.Reflection
Imports Xunit

''' <summary>
''' The exchanges with the RENBEDOR stand-in through UpdateWebStart and GetWebdatenAbo.
''' </summary>
Public Class UpdateTest

    ''' <summary>
    ''' One fixed issue date serves both the structure and the version rows, so the value read back
    ''' later can be compared exactly.
    ''' </summary>
    Private Shared ReadOnly datAusgabe As New DateTime(2026, 1, 15, 8, 30, 0)

    ''' <summary>
    ''' A store with both product groups, a structure row for each group and a version for PG1.
    ''' </summary>
    Private Shared Sub ProduktgruppenAnlegen(ByVal strDaten As String, ByVal strStore As String)
        Dim strServer As String = NeuerDatenordner(False)

        ' Both product groups go into the client folder and the server folder alike, so each side
        ' knows PG1 and PG2 under the same integer keys.
        For Each strOrdner As String In {strDaten, strServer}
            Einfuegen(strOrdner, "vgProduktgruppe", "IDProduktgruppe", "PG1", "IDINTProduktgruppe", 1, "Bezeichnung", "Gruppe 1")
            Einfuegen(strOrdner, "vgProduktgruppe", "IDProduktgruppe", "PG2", "IDINTProduktgruppe", 2, "Bezeichnung", "Gruppe 2")
        Next
        ' The structure and version rows exist only on the server, so an empty client table later
        ' shows that nothing was copied.
        Einfuegen(strServer, "staProduktgruppenstruktur", "IDProduktgruppenStruktur", "S1", "IDProduktgruppe", "PG1", "Titel", "Struktur 1", "Ausgabedatum", datAusgabe, "nAktiv", True)
        Einfuegen(strServer, "staProduktVersionen", "IDProduktVersion", "V1", "IDProduktgruppenStruktur", "S1", "Titel", "Version 1", "Ausgabedatum", datAusgabe, "Verbindlichzahl", 3)
        ' An article group with a child group and an article in the child.
        Einfuegen(strServer, "staProduktgruppenArtikelgruppen", "IDArtikelgruppe", "AG1", "IDProduktgruppe", "PG1")
        ' AG2 hangs under AG1 and holds the only article, so that article can be reached only
        ' through the child group.
        Einfuegen(strServer, "staProduktgruppenArtikelgruppen", "IDArtikelgruppe", "AG2", "IDArtikelgruppeParent", "AG1", "IDProduktgruppe", "PG1")
        Einfuegen(strServer, "staProduktgruppenArtikelgruppenArtikel", "IDArtikelArtikelgruppen", "AA1", "IDArtikelgruppe", "AG2", "Bezeichnung", "Artikel 1")
        ' The order matters: PG1's tables are passed here before the structure row is changed
        ' below.
        ServerDaten(strStore, "PG1", strServer, "vgProduktgruppe", "staProduktgruppenstruktur", "staProduktVersionen", "staProduktgruppenArtikelgruppen", "staProduktgruppenArtikelgruppenArtikel")
        ' The single structure row becomes S2 of PG2, keeping its issue date, so PG2 gets a
        ' structure row of its own.
        Ausfuehren(strServer, "RENBEDOR3", "UPDATE staProduktgruppenstruktur SET IDProduktgruppenStruktur = 'S2', IDProduktgruppe = 'PG2'")
        ServerDaten(strStore, "PG2", strServer, "vgProduktgruppe", "staProduktgruppenstruktur")
    End Sub

    ''' <summary>
    ''' Each removed match shortens the text by the search length, so the difference divided by it
    ''' counts non-overlapping matches: "abab" and "ab" give (4 - 0) \ 2 = 2; an empty search string
    ''' divides by zero.
    ''' </summary>
    Private Shared Function Anzahl(ByVal strText As String, ByVal strSuche As String) As Integer
        Return (strText.Length - strText.Replace(strSuche, "").Length) \ strSuche.Length
    End Function

    <Fact>
    Public Sub ContentUpdateBringsEachGroupsRowsAndFindsNothingTheSecondTime()
        Using svServer As New StandInServer()
            Dim strDaten As String = NeuerDatenordner()
            Dim strMeldung As String = ""
            Dim bolNeueDaten As Boolean

            ' With two groups set up, each message below is expected twice, once per group.
            ProduktgruppenAnlegen(strDaten, svServer.strStore)
            ' A licence with a key and two single licences: the local check refuses each of them.
            Einfuegen(strDaten, "staLizenzen", "IDLizenzen", "L1", "IDINTProduktgruppe", 1, "Name", "Kunde", "Ort", "Ort", "Lizenzkey", "KEY-1")
            Einfuegen(strDaten, "staAppLizenzen", "IDAppLizenzen", "A1", "AppLizenznummer", 1, "Name", "Kunde", "Ort", "Ort", "Lizenzkey", "APP-1")
            Einfuegen(strDaten, "staAppLizenzen", "IDAppLizenzen", "A2", "AppLizenznummer", 2, "Name", "Kunde", "Ort", "Ort", "Lizenzkey", "")

            ' The first run should copy S1 from PG1 and S2 from PG2 into the client folder.
            Assert.True(SollaVo.UpdateWebStart(strMeldung, bolNeueDaten))

            Assert.Equal(2, Anzahl(strMeldung, "Es sind Updates verfügbar"))
            Assert.Equal(2, Anzahl(strMeldung, "Lizenzart ungültig"))
            Assert.Contains("Kein Lizenzkey vorhanden", strMeldung)
            ' The flag stays False even though rows arrived in this run.
            Assert.False(bolNeueDaten)
            ' Sorting by ID puts S1 first, so Rows(1) is S2, the row rewritten for PG2 that kept
            ' datAusgabe.
            Dim dtStruktur As DataTable = Lesen(strDaten, "SELECT IDProduktgruppenStruktur, IDProduktgruppe, Ausgabedatum FROM staProduktgruppenstruktur ORDER BY IDProduktgruppenStruktur")
            Assert.Equal({"S1", "S2"}, dtStruktur.Rows.Cast(Of DataRow).Select(Function(dr) dr("IDProduktgruppenStruktur")))
            Assert.Equal(datAusgabe, dtStruktur.Rows(1)("Ausgabedatum"))
            ' The expected value is the Long 3L, so the boxed column value must compare equal as
            ' Long.
            Assert.Equal(3L, Lesen(strDaten, "SELECT Verbindlichzahl FROM staProduktVersionen WHERE IDProduktVersion = 'V1'").Rows(0)(0))

            ' The message is cleared so the counts below cover only the second run.
            strMeldung = ""
            SollaVo.UpdateWebStart(strMeldung, bolNeueDaten)

            Assert.Equal(2, Anzahl(strMeldung, "Es wurden keine Updates gefunden"))
            Assert.DoesNotContain("Es sind Updates verfügbar", strMeldung)
            Assert.DoesNotContain("Fehler", strMeldung)

            ' A session that finds nothing reports no new data.
            Dim objErgebnis As Object = GetType(SollaVo.TimerService).Assembly.GetType("SollaVo.modUpdateWebStart").GetMethod("GetWebdatenAbo", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {"", SollaVo.GetMachineID(), "PG1", Now, SollaVo.GetLetzterStichtag(Now), "Kunde", "Ort", "", "", "", "", True})
            Assert.False(CBool(objErgebnis.GetType().GetField("bolNeueDaten").GetValue(objErgebnis)))
        End Using
    End Sub

    <Fact>
    Public Sub NewerServerVersionStopsTheExchange()
        Dim svcTimer As New SollaVo.TimerService()

        ' The service's start sets the version that the server's is compared with.
        GetType(SollaVo.TimerService).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svcTimer, New Object() {New String() {}})
        GetType(SollaVo.TimerService).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svcTimer, Nothing)

        ' This server is built with "1.5", and both groups end with the demand for a new software
        ' version.
        Using svServer As New StandInServer("1.5")
            Dim strDaten As String = NeuerDatenordner()
            Dim strMeldung As String = ""

            ProduktgruppenAnlegen(strDaten, svServer.strStore)

            SollaVo.UpdateWebStart(strMeldung, False)

            Assert.Equal(2, Anzahl(strMeldung, "Es wird eine neue Softwareversion benötigt!"))
            ' Nothing was copied, because the server holds the structure rows and the client table
            ' is still empty.
            Assert.Equal(0, Lesen(strDaten, "SELECT * FROM staProduktgruppenstruktur").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LicensedUpdateSendsTheClientInformationAndEndsAtTheServersRefusal()
        Using svServer As New StandInServer()
            Dim strDaten As String = NeuerDatenordner()
            ' The array is kept because Invoke writes ByRef arguments back into it, which is how
            ' the message in element 0 is read after the call.
            Dim objArgumente As Object() = {"", SollaVo.GetMachineID(), "PG1", Now, SollaVo.GetLetzterStichtag(Now), "Kunde", "Ort", "KEY-1", "REG-1", "FREI-1", "", False}

            ProduktgruppenAnlegen(strDaten, svServer.strStore)

            ' Called as UpdateWebStart calls it behind the local licence check.
            GetType(SollaVo.TimerService).Assembly.GetType("SollaVo.modUpdateWebStart").GetMethod("GetWebdatenAbo", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, objArgumente)

            Assert.Contains("Die Lizenz wurde vom Server abgelehnt.", CStr(objArgumente(0)))
            ' The server's log line must hold a token without spaces, the customer name, a number
            ' and a count of seven items.
            Assert.Matches("UpdateStart \S+ Kunde \d+: 7 Angaben", svServer.Ausgabe())
            Assert.Contains("UpdateEnde", svServer.Ausgabe())
            ' After the server's refusal, no structure row reaches the client.
            Assert.Equal(0, Lesen(strDaten, "SELECT * FROM staProduktgruppenstruktur").Rows.Count)
        End Using
    End Sub
End Class
