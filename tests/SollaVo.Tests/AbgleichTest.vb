Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' The data steps behind the licence checks: comparing the server's tables with the local ones and
''' writing the differences, for a product group, the single licences and the dictionary.
''' </summary>
Public Class AbgleichTest

    Private Shared Function ServerDatenLesen(ByVal strStore As String, ByVal strName As String) As DataSet
        Dim dsServer As New DataSet

        dsServer.ReadXml(Path.Combine(strStore, strName & ".xml"), XmlReadMode.ReadSchema)
        Return dsServer
    End Function

    ''' <summary>
    ''' Returns the first column of every row as a flat array, so assertions can compare it with an
    ''' array literal. A query with no rows gives an empty array. Pass "FSVWB" for the dictionary
    ''' tables, which live in their own database.
    ''' </summary>
    Private Shared Function Spalte(ByVal strDaten As String, ByVal strSQL As String, Optional ByVal strDB As String = "RENBEDOR3") As Object()
        Return Lesen(strDaten, strSQL, strDB).Rows.Cast(Of DataRow).Select(Function(dr) dr(0)).ToArray()
    End Function

    <Fact>
    Public Sub ProductGroupRowsEndAsOnTheServerAndChangedFilesAreFetchedOnlyForALicence()
        ' Only this folder becomes the program's data folder. The server folder made next with
        ' False is a second database that the test fills and exports, and it also holds the
        ' server's copies of the files.
        Dim strDaten As String = NeuerDatenordner()
        Dim strServer As String = NeuerDatenordner(False)
        Dim strMeldung As String = ""
        Dim dsUp As New DataSet

        ' Each file exists on both sides with different text, so its local hash differs from the
        ' server's. The rows carry the server copy's MD5 in md5FGD.
        File.WriteAllText(Path.Combine(strServer, "v4.pdf"), "neu")
        File.WriteAllText(Path.Combine(strDaten, "v4.pdf"), "alt")
        File.WriteAllText(Path.Combine(strServer, "p1.pdf"), "neu")
        File.WriteAllText(Path.Combine(strDaten, "p1.pdf"), "alt")
        ' The rows in this loop are written identically into both databases, so they match as
        ' rows. Any update to them can then come only from the file hashes, not from the content.
        For Each strOrdner As String In {strDaten, strServer}
            Einfuegen(strOrdner, "staProduktgruppenstruktur", "IDProduktgruppenStruktur", "S1", "IDProduktgruppe", "PG1")
            ' DateiLink is the file URI of the server's v4.pdf, and md5FGD holds that copy's hash
            ' in both databases.
            Einfuegen(strOrdner, "staProduktVersionen", "IDProduktVersion", "V4", "IDProduktgruppenStruktur", "S1", "Titel", "Datei", "DateiLink", New Uri(Path.Combine(strServer, "v4.pdf")).AbsoluteUri, "DateiDatei", "v4.pdf", "md5FGD", SollaVo.MD5FileHash(Path.Combine(strServer, "v4.pdf")))
            ' An article without an extension is not hashed; the files of the tables after it still are.
            Einfuegen(strOrdner, "staProduktVersionenArtikel", "IDProduktArtikel", "VA1", "IDProduktVersion", "V4")
            Einfuegen(strOrdner, "pubRENBEDORAktuellStrasse", "IDArtikel", "P1", "ArtikelLink", New Uri(Path.Combine(strServer, "p1.pdf")).AbsoluteUri, "ArtikelDatei", "p1.pdf", "md5FGD", SollaVo.MD5FileHash(Path.Combine(strServer, "p1.pdf")))
        Next
        ' V1 exists on both sides with a different Titel, V2 is only local and V3 only on the
        ' server. The expected end is therefore V1 "neu", V3 "neu" and V4 unchanged, with V2 gone.
        Einfuegen(strDaten, "staProduktVersionen", "IDProduktVersion", "V1", "IDProduktgruppenStruktur", "S1", "Titel", "alt")
        Einfuegen(strDaten, "staProduktVersionen", "IDProduktVersion", "V2", "IDProduktgruppenStruktur", "S1", "Titel", "entfernt")
        Einfuegen(strServer, "staProduktVersionen", "IDProduktVersion", "V1", "IDProduktgruppenStruktur", "S1", "Titel", "neu")
        Einfuegen(strServer, "staProduktVersionen", "IDProduktVersion", "V3", "IDProduktgruppenStruktur", "S1", "Titel", "neu")
        Einfuegen(strDaten, "staLizenzenNews", "IDLizenzenNews", "N1", "Bezeichnung", "bleibt")
        ' Store and source are the same folder here. The four tables go into PG1.xml.
        ServerDaten(strServer, "PG1", strServer, "staProduktgruppenstruktur", "staProduktVersionen", "staProduktVersionenArtikel", "pubRENBEDORAktuellStrasse")

        ' Content only: the rows, but no file hashes and no downloads.
        Assert.Equal("YES", SollaVo.MakeServerClientAbgleich(dsUp, ServerDatenLesen(strServer, "PG1"), "PG1", Now, Now, True))
        SollaVo.WriteUpdateServerClient(dsUp, strMeldung, Nothing, Now, Now, "", "", "", "", "", "", True)

        Assert.Equal({"V1", "neu", "V3", "neu", "V4", "Datei"}, Lesen(strDaten, "SELECT IDProduktVersion, Titel FROM staProduktVersionen ORDER BY IDProduktVersion").Rows.Cast(Of DataRow).SelectMany(Function(dr) dr.ItemArray))
        Assert.Equal("alt", File.ReadAllText(Path.Combine(strDaten, "v4.pdf")))
        ' A fresh comparison after the write finds nothing left to do in content-only mode.
        Assert.Equal("NO", SollaVo.MakeServerClientAbgleich(New DataSet, ServerDatenLesen(strServer, "PG1"), "PG1", Now, Now, True))

        ' With a licence: the local file's hash differs from the server's, so it is fetched.
        Assert.Equal("YES", SollaVo.MakeServerClientAbgleich(dsUp, ServerDatenLesen(strServer, "PG1"), "PG1", Now, Now, False))
        ' The rows already match after the first write, so the YES above comes only from the hash
        ' of the local v4.pdf differing from md5FGD. This write then copies the server files over
        ' the local ones.
        SollaVo.WriteUpdateServerClient(dsUp, strMeldung, Nothing, Now, Now, "", "", "", "", "", "", False)

        Assert.Equal("neu", File.ReadAllText(Path.Combine(strDaten, "v4.pdf")))
        Assert.Equal("neu", File.ReadAllText(Path.Combine(strDaten, "p1.pdf")))
        Assert.Contains("Datei v4.pdf geladen", strMeldung)
        Assert.Contains("staProduktVersionen V2 gelöscht", strMeldung)
        Assert.Equal({"N1"}, Spalte(strDaten, "SELECT IDLizenzenNews FROM staLizenzenNews"))
        ' After the files are fetched, their hashes equal md5FGD, so even the full comparison
        ' finds nothing.
        Assert.Equal("NO", SollaVo.MakeServerClientAbgleich(New DataSet, ServerDatenLesen(strServer, "PG1"), "PG1", Now, Now, False))
    End Sub

    <Fact>
    Public Sub SingleLicenceRowsEndAsOnTheServer()
        Dim strDaten As String = NeuerDatenordner()
        Dim strServer As String = NeuerDatenordner(False)
        Dim strMeldung As String = ""
        Dim dsUp As New DataSet

        File.WriteAllText(Path.Combine(strServer, "a2.pdf"), "neu")
        Einfuegen(strDaten, "staAppArtikel", "IDArtikel", "A1", "Bezeichnung", "alt")
        Einfuegen(strServer, "staAppArtikel", "IDArtikel", "A1", "Bezeichnung", "neu")
        Einfuegen(strServer, "staAppArtikel", "IDArtikel", "A2", "Bezeichnung", "neu", "ArtikelLink", New Uri(Path.Combine(strServer, "a2.pdf")).AbsoluteUri, "ArtikelDatei", "a2.pdf", "md5FGD", SollaVo.MD5FileHash(Path.Combine(strServer, "a2.pdf")))
        Einfuegen(strDaten, "staAppProdukt", "IDAppProdukt", "P1", "Bezeichnung", "entfernt")
        Einfuegen(strServer, "vgArtikelLink", "IDLink", "K1", "Link", "neu", "IDArtikel", "A2")
        Einfuegen(strDaten, "staAppLizenzenArtikel", "IDAppLizenzenArtikel", "Z1", "IDArtikel", "A1")
        ServerDaten(strServer, "Einzel", strServer, "staAppArtikel", "staAppProdukt", "vgArtikelLink")

        Assert.Equal("YES", SollaVo.MakeAppServerClientAbgleich(dsUp, ServerDatenLesen(strServer, "Einzel")))
        ' No content-only flag is passed here, so the file of A2 is fetched too.
        SollaVo.WriteUpdateAppServerClient(dsUp, strMeldung, Nothing, "", "", "", "", "", "")

        Assert.Equal({"neu", "neu"}, Spalte(strDaten, "SELECT Bezeichnung FROM staAppArtikel ORDER BY IDArtikel"))
        Assert.Empty(Spalte(strDaten, "SELECT * FROM staAppProdukt"))
        Assert.Equal({"K1"}, Spalte(strDaten, "SELECT IDLink FROM vgAppArtikelLink"))
        Assert.Equal({"Z1"}, Spalte(strDaten, "SELECT IDAppLizenzenArtikel FROM staAppLizenzenArtikel"))
        Assert.Equal("neu", File.ReadAllText(Path.Combine(strDaten, "a2.pdf")))
        Assert.Equal("NO", SollaVo.MakeAppServerClientAbgleich(New DataSet, ServerDatenLesen(strServer, "Einzel")))
    End Sub

    <Fact>
    Public Sub DictionaryIsExtractedThenGetsNewChangedAndRemovedProductions()
        Using svServer As New StandInServer()
            Dim strDaten As String = NeuerDatenordner()
            Dim strServer As String = svServer.strStore
            ' GetWebdatenWB is a non-public shared method of modUpdateWebStart and is reached by
            ' reflection.
            Dim miWB As MethodInfo = GetType(SollaVo.TimerService).Assembly.GetType("SollaVo.modUpdateWebStart").GetMethod("GetWebdatenWB", BindingFlags.NonPublic Or BindingFlags.Static)
            ' The first element is the message text. MethodInfo.Invoke writes ByRef arguments back
            ' into this array, so objArgumente(0) holds the messages after each call.
            Dim objArgumente As Object() = {"", New SollaVo.RENBEDORService(), SollaVo.GetMachineID(), "Kunde", "Ort", "APP-1", "REG-1", "FREI-1"}
            Dim strTabellen As String() = {"staWoerterbuchProduktion", "staWoerterbuchProduktionInhalt", "staWoerterbuchProduktionLinks"}

            SchemaAnlegen(strServer, "FSVWB")
            For Each strWB As String In {"W1", "W2", "W3"}
                Einfuegen(strDaten, "staAppArtikel", "IDArtikel", "A" & strWB, "IDWoerterbuchProduktion", strWB)
            Next
            ' A second article with the same dictionary: it is still one production.
            Einfuegen(strDaten, "staAppArtikel", "IDArtikel", "AW2b", "IDWoerterbuchProduktion", "W2")
            Einfuegen(strServer, "staWoerterbuchProduktion", "IDWoerterbuchProduktion", "W1", "Bezeichnung", "Eins", "CountBegriffe", 1, "CountLink", 1)
            Einfuegen(strServer, "staWoerterbuchProduktionInhalt", "IDWoerterbuchProduktionInhalt", "I1", "IDWoerterbuchProduktion", "W1", "Begriff", "Achse")
            Einfuegen(strServer, "staWoerterbuchProduktionLinks", "IDWoerterbuchProduktionLinks", "K1", "IDWoerterbuchProduktion", "W1", "LinkText", "Achse")
            Einfuegen(strServer, "staWoerterbuchProduktion", "IDWoerterbuchProduktion", "W2", "Bezeichnung", "Zwei", "CountBegriffe", 1, "CountLink", 0)
            Einfuegen(strServer, "staWoerterbuchProduktionInhalt", "IDWoerterbuchProduktionInhalt", "I2", "IDWoerterbuchProduktion", "W2", "Begriff", "Bremse")
            ServerDaten(strServer, "Woerterbuch", strServer, strTabellen)

            miWB.Invoke(Nothing, objArgumente)

            Assert.True(File.Exists(Path.Combine(strDaten, "FSVWB.fgd")))
            Assert.Equal({"W1", "W2"}, Spalte(strDaten, "SELECT IDWoerterbuchProduktion FROM staWoerterbuchProduktion ORDER BY 1", "FSVWB"))
            Assert.Equal({"I1", "I2"}, Spalte(strDaten, "SELECT IDWoerterbuchProduktionInhalt FROM staWoerterbuchProduktionInhalt ORDER BY 1", "FSVWB"))
            Assert.Equal({"K1"}, Spalte(strDaten, "SELECT IDWoerterbuchProduktionLinks FROM staWoerterbuchProduktionLinks", "FSVWB"))

            ' Between the runs W1 is renamed and gets a second term, W2 loses its production and
            ' its term, and W3 appears. The test expects the second run to apply all three
            ' changes.
            Ausfuehren(strServer, "FSVWB", "UPDATE staWoerterbuchProduktion SET Bezeichnung = 'Eins neu', CountBegriffe = 2 WHERE IDWoerterbuchProduktion = 'W1'")
            Einfuegen(strServer, "staWoerterbuchProduktionInhalt", "IDWoerterbuchProduktionInhalt", "I3", "IDWoerterbuchProduktion", "W1", "Begriff", "Achslast")
            Ausfuehren(strServer, "FSVWB", "DELETE FROM staWoerterbuchProduktion WHERE IDWoerterbuchProduktion = 'W2'")
            Ausfuehren(strServer, "FSVWB", "DELETE FROM staWoerterbuchProduktionInhalt WHERE IDWoerterbuchProduktion = 'W2'")
            Einfuegen(strServer, "staWoerterbuchProduktion", "IDWoerterbuchProduktion", "W3", "Bezeichnung", "Drei", "CountBegriffe", 0, "CountLink", 0)
            ServerDaten(strServer, "Woerterbuch", strServer, strTabellen)

            ' The text is reset so that the assertions below see only the second run's messages.
            objArgumente(0) = ""
            miWB.Invoke(Nothing, objArgumente)

            ' W1 already exists locally, so the second run must not report it as added.
            Assert.DoesNotContain("Wörterbuch Produktion Eins hinzugefügt", CStr(objArgumente(0)))
            Assert.Equal({"Eins neu", "Drei"}, Spalte(strDaten, "SELECT Bezeichnung FROM staWoerterbuchProduktion ORDER BY IDWoerterbuchProduktion", "FSVWB"))
            Assert.Equal({"I1", "I3"}, Spalte(strDaten, "SELECT IDWoerterbuchProduktionInhalt FROM staWoerterbuchProduktionInhalt ORDER BY 1", "FSVWB"))
            ' W2 is named by two local articles (AW2 and AW2b), but its removal is expected to be
            ' reported exactly once.
            Assert.Single(Text.RegularExpressions.Regex.Matches(CStr(objArgumente(0)), "Wörterbuch Produktion Zwei gelöscht"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceWritesChangeOnlyTheMatchingRow()
        Dim strDaten As String = NeuerDatenordner()
        ' A fixed date, so the stored value can be compared exactly with what is read back.
        Dim datUpdate As New DateTime(2026, 12, 1, 6, 30, 0)

        For Each strNr As String In {"1", "2"}
            Einfuegen(strDaten, "staLizenzen", "IDLizenzen", "L" & strNr, "Name", "Kunde", "Ort", "Ort", "Lizenzkey", "KEY-" & strNr, "Registrierung", "REG-" & strNr)
            Einfuegen(strDaten, "staAppLizenzen", "IDAppLizenzen", "A" & strNr, "Lizenzkey", "APP-" & strNr)
        Next

        ' KEY-2 with REG-2 matches L2, so the extra key is written there. KEY-2 with REG-1 matches
        ' no row and returns False.
        Assert.True(SollaVo.WriteLizenzZusatzUpdate("KEY-2", "REG-2", "ZUSATZ"))
        Assert.False(SollaVo.WriteLizenzZusatzUpdate("KEY-2", "REG-1", "FALSCH"))
        ' Name, place, key and registration match L1. The call with the name "Andere" matches none
        ' and returns False.
        Assert.True(SollaVo.WriteLizenzUpdate("Kunde", "Ort", SollaVo.GetMachineID(), "KEY-1", "REG-1", "FREI"))
        Assert.False(SollaVo.WriteLizenzUpdate("Andere", "Ort", SollaVo.GetMachineID(), "KEY-2", "REG-2", "FALSCH"))
        SollaVo.SetDBLastUpdateDatum("L2", datUpdate)
        SollaVo.SetDBLastAppUpdateDatum("A1", datUpdate)

        ' Row order is L1 then L2, each giving LizenzkeyZusatz, Freischaltung and LetztesUpdate.
        ' L1 holds only FREI and L2 holds ZUSATZ and the date, so the two refused calls left no
        ' value behind.
        Assert.Equal({DBNull.Value, "FREI", DBNull.Value, "ZUSATZ", DBNull.Value, datUpdate}, Lesen(strDaten, "SELECT LizenzkeyZusatz, Freischaltung, LetztesUpdate FROM staLizenzen ORDER BY IDLizenzen").Rows.Cast(Of DataRow).SelectMany(Function(dr) dr.ItemArray))
        Assert.Equal({datUpdate, DBNull.Value}, Spalte(strDaten, "SELECT LetztesUpdate FROM staAppLizenzen ORDER BY IDAppLizenzen"))
    End Sub
End Class
