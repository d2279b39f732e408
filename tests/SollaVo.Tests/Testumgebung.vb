Imports System.Data.Common
Imports System.Net.Sockets

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Data folders made from the shipped schema, rows written into them, and the RENBEDOR stand-in
''' server started on a loopback port with a store that the test writes.
''' </summary>
Public Module Testumgebung

    ''' <summary>
    ''' The .fgd files are SQLite databases, opened through this provider factory by Verbinden.
    ''' </summary>
    Private ReadOnly dbFactory As DbProviderFactory = DbProviderFactories.GetFactory("Mono.Data.Sqlite")

    ''' <summary>
    ''' A new folder with RENBEDOR3.fgd made from the schema; with bolProgramm it becomes the
    ''' program's data folder.
    ''' </summary>
    Public Function NeuerDatenordner(Optional ByVal bolProgramm As Boolean = True) As String
        ' A GUID in format "N" gives a new folder name on every call. Nothing here deletes the
        ' folders.
        Dim strOrdner As String = IO.Path.Combine(IO.Path.GetTempPath(), "SollaVoTest" & Guid.NewGuid().ToString("N"))

        IO.Directory.CreateDirectory(strOrdner)
        SchemaAnlegen(strOrdner, "RENBEDOR3")
        If bolProgramm Then
            ' These are the program's shared settings, so the last call with True decides which
            ' folder the program uses. Tests must therefore make the program's folder with True
            ' and any other folders with False.
            SollaVo.strSYSDBPfad = strOrdner
            SollaVo.SetConnectionString(strOrdner)
        End If
        Return strOrdner
    End Function

    Public Sub SchemaAnlegen(ByVal strOrdner As String, ByVal strDB As String)
        ' The schema is read from a Schema folder beside the test binaries, as <strDB>.sql.
        Dim strSchema As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", strDB & ".sql"))

        ' The empty file is opened as an empty SQLite database, which the CREATE statements then
        ' fill.
        IO.File.WriteAllBytes(IO.Path.Combine(strOrdner, strDB & ".fgd"), New Byte() {})
        ' Splitting on ";" requires that the schema uses ";" only between statements. Chunks
        ' without the uppercase word CREATE, such as the whitespace after the last ";", are
        ' skipped.
        For Each strBefehl As String In strSchema.Split(";"c)
            If strBefehl.Contains("CREATE") Then
                Ausfuehren(strOrdner, strDB, strBefehl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each call opens and disposes its own connection and returns the number of affected rows.
    ''' </summary>
    Public Function Ausfuehren(ByVal strOrdner As String, ByVal strDB As String, ByVal strSQL As String, ByVal ParamArray objWerte() As Object) As Integer
        Using dcn As DbConnection = Verbinden(strOrdner, strDB), cmd As DbCommand = dcn.CreateCommand()
            cmd.CommandText = strSQL
            For Each objWert As Object In objWerte
                Dim prm As DbParameter = cmd.CreateParameter()
                ' The parameters have no names, so they bind to the ? placeholders in the order
                ' the values are given.
                prm.Value = objWert
                cmd.Parameters.Add(prm)
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Inserts a row given as column name, value, column name, value, ...
    ''' </summary>
    Public Sub Einfuegen(ByVal strOrdner As String, ByVal strTabelle As String, ByVal ParamArray objSpaltenWerte() As Object)
        Dim strSpalten As New List(Of String)
        Dim objWerte As New List(Of Object)

        ' Values are taken in pairs, so an odd count leaves the last name without a value and
        ' fails on i + 1. For example, ("IDArtikel", "A1", "Bezeichnung", "alt") gives INSERT INTO
        ' t (IDArtikel, Bezeichnung) VALUES (?, ?).
        For i As Integer = 0 To objSpaltenWerte.Length - 1 Step 2
            strSpalten.Add(CStr(objSpaltenWerte(i)))
            objWerte.Add(objSpaltenWerte(i + 1))
        Next
        ' Tables starting with staWoerterbuch go to FSVWB and all others to RENBEDOR3. ServerDaten
        ' uses the same rule.
        Ausfuehren(strOrdner, If(strTabelle.StartsWith("staWoerterbuch"), "FSVWB", "RENBEDOR3"), "INSERT INTO " & strTabelle & " (" & String.Join(", ", strSpalten) & ") VALUES (" & String.Join(", ", strSpalten.Select(Function(s) "?")) & ")", objWerte.ToArray())
    End Sub

    Public Function Lesen(ByVal strOrdner As String, ByVal strSQL As String, Optional ByVal strDB As String = "RENBEDOR3") As DataTable
        Dim dt As New DataTable

        Using dcn As DbConnection = Verbinden(strOrdner, strDB), dad As DbDataAdapter = dbFactory.CreateDataAdapter()
            dad.SelectCommand = dcn.CreateCommand()
            dad.SelectCommand.CommandText = strSQL
            ' Fill creates the columns from the result, so the table needs no schema beforehand.
            dad.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Writes the named tables of the folder's database into the server's store as strName.xml.
    ''' </summary>
    Public Sub ServerDaten(ByVal strStore As String, ByVal strName As String, ByVal strOrdner As String, ByVal ParamArray strTabellen() As String)
        Dim ds As New DataSet

        For Each strTabelle As String In strTabellen
            Dim dt As DataTable = Lesen(strOrdner, "SELECT * FROM " & strTabelle, If(strTabelle.StartsWith("staWoerterbuch"), "FSVWB", "RENBEDOR3"))
            ' The table is named before it is added. An unnamed table would get a generated name,
            ' and its XML element would then not carry the database table's name.
            dt.TableName = strTabelle
            ds.Tables.Add(dt)
        Next
        ' WriteSchema lets ReadXml with ReadSchema restore the column types. An existing file is
        ' overwritten, which the dictionary test relies on when it exports again.
        ds.WriteXml(IO.Path.Combine(strStore, strName & ".xml"), XmlWriteMode.WriteSchema)
    End Sub

    Private Function Verbinden(ByVal strOrdner As String, ByVal strDB As String) As DbConnection
        Dim dcn As DbConnection = dbFactory.CreateConnection()

        dcn.ConnectionString = "Data Source=" & IO.Path.Combine(strOrdner, strDB & ".fgd")
        dcn.Open()
        Return dcn
    End Function

    Public Function Projektordner() As String
        Dim strOrdner As String = AppDomain.CurrentDomain.BaseDirectory

        Do Until IO.Directory.Exists(IO.Path.Combine(strOrdner, "stubs"))
            ' TrimEnd is needed because BaseDirectory ends with "/", and GetDirectoryName would
            ' otherwise only drop that slash instead of going up a level. A stubs folder must
            ' exist somewhere above the test binaries.
            strOrdner = IO.Path.GetDirectoryName(strOrdner.TrimEnd("/"c))
        Loop
        Return strOrdner
    End Function
End Module

''' <summary>
''' The stand-in of stubs/RENBEDORServer on a free loopback port, with an empty store; the
''' program's setting RENBEDORService_Url points at it. Its console output is kept.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    ''' <summary>
    ''' A separate database folder made with False, so it never becomes the program's data folder.
    ''' </summary>
    Public ReadOnly strStore As String = NeuerDatenordner(False)
    Public ReadOnly sbAusgabe As New Text.StringBuilder
    Private ReadOnly prcServer As Process

    Public Sub New()
        Me.New("1.0")
    End Sub

    Public Sub New(ByVal strVersion As String)
        ' Port 0 lets the system choose a free port. The listener is stopped again so that the
        ' server can bind that port.
        Dim tlFrei As New TcpListener(Net.IPAddress.Loopback, 0)
        Dim intPort As Integer

        tlFrei.Start()
        intPort = CType(tlFrei.LocalEndpoint, Net.IPEndPoint).Port
        tlFrei.Stop()

        prcServer = New Process()
        prcServer.StartInfo = New ProcessStartInfo("dotnet", String.Format("""{0}"" --urls http://127.0.0.1:{1} --Daten ""{2}"" --Softwareversion {3}", IO.Path.Combine(Projektordner(), "stubs", "RENBEDORServer", "bin", "Debug", "net10.0", "RENBEDORServer.dll"), intPort, strStore, strVersion)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Output lines arrive on another thread, hence the lock shared with Ausgabe. The end of
        ' the stream arrives with e.Data as Nothing, which adds an empty line.
        AddHandler prcServer.OutputDataReceived, Sub(sender, e)
                                                     SyncLock sbAusgabe
                                                         sbAusgabe.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
        prcServer.Start()
        prcServer.BeginOutputReadLine()

        ' Tries to connect up to 300 times, 100 ms apart, which is about 30 seconds. If the port
        ' never opens, the loop just ends and the URL is set anyway.
        For i As Integer = 1 To 300
            Try
                Using tcServer As New TcpClient("127.0.0.1", intPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        SollaVo.My.MySettings.Default("RENBEDORService_Url") = "http://127.0.0.1:" & intPort & "/RENBEDORService.asmx"
    End Sub

    Public Function Ausgabe() As String
        SyncLock sbAusgabe
            Return sbAusgabe.ToString()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waits after Kill so that the process has ended before the next test starts another one.
        prcServer.Kill()
        prcServer.WaitForExit()
    End Sub
End Class
