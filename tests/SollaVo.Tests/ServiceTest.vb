Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The service's start and stop, its daily run through its own timer handler, and its installer.
''' The daily run reads HKEY_LOCAL_MACHINE\SOFTWARE\SollaVo, which these tests set and remove.
''' </summary>
Public Class ServiceTest

    ''' <summary>
    ''' Calls a non-public instance method of the service by name. The ParamArray becomes Invoke's
    ''' argument array, so a call with no extra arguments suits a parameterless method such as
    ''' OnStop.
    ''' </summary>
    Private Shared Sub Aufrufen(ByVal svcTimer As SollaVo.TimerService, ByVal strMethode As String, ByVal ParamArray objArgumente() As Object)
        GetType(SollaVo.TimerService).GetMethod(strMethode, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(svcTimer, objArgumente)
    End Sub

    ''' <summary>
    ''' CreateSubKey opens the key if it already exists, so each call overwrites both values.
    ''' UpdateZeit is the time as HHmm.
    ''' </summary>
    Private Shared Sub Registrieren(ByVal strDatenpfad As String, ByVal strZeit As String)
        Using rkSollaVo As RegistryKey = Registry.LocalMachine.CreateSubKey(SollaVo.strRegSchluessel)
            rkSollaVo.SetValue("Datenpfad", strDatenpfad)
            rkSollaVo.SetValue("UpdateZeit", strZeit)
        End Using
    End Sub

    Private Shared Function Logdateien(ByVal strOrdner As String) As String()
        Return Directory.GetFiles(strOrdner, "RENBEDORService*.log")
    End Function

    <Fact>
    Public Sub StartStartsTheTimerAndStopStopsIt()
        Dim svcTimer As New SollaVo.TimerService()
        ' The private timer field is read by reflection so that Enabled can be checked after
        ' OnStart and OnStop.
        Dim tmrService As Timers.Timer = CType(GetType(SollaVo.TimerService).GetField("_ServiceTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(svcTimer), Timers.Timer)

        ' The string array is wrapped in an Object array. Passed alone, it would convert to the
        ' ParamArray itself and OnStart would get no argument.
        Aufrufen(svcTimer, "OnStart", New Object() {New String() {}})
        Assert.True(tmrService.Enabled)
        Assert.Equal(1.0, SollaVo.dblSoftwareVersion)

        Aufrufen(svcTimer, "OnStop")
        Assert.False(tmrService.Enabled)
    End Sub

    <Fact>
    Public Sub DailyRunWritesItsLogOnceAtTheSetMinuteIntoAWritableFolder()
        Using svServer As New StandInServer()
            DailyRun()
        End Using
    End Sub

    Private Shared Sub DailyRun()
        Dim strDaten As String = NeuerDatenordner()
        Dim strLeer As String = Path.Combine(strDaten, "leer")
        Dim svcTimer As New SollaVo.TimerService()
        Dim strZeit As String

        Einfuegen(strDaten, "vgProduktgruppe", "IDProduktgruppe", "PG1", "IDINTProduktgruppe", 1, "Bezeichnung", "Gruppe 1")
        Directory.CreateDirectory(strLeer)
        ' Sleeps through the last seconds of a minute, so that every DoWork call below falls in
        ' the minute stored in strZeit.
        Do While Now.Second > 50
            Threading.Thread.Sleep(1000)
        Loop
        strZeit = Now.ToString("HHmm")
        Try
            ' A time two minutes ahead is not the run time, so no log is expected.
            Registrieren(strDaten, Now.AddMinutes(2).ToString("HHmm"))
            Aufrufen(svcTimer, "DoWork", Nothing, Nothing)
            Assert.Empty(Logdateien(strDaten))

            ' The time matches but the folder does not exist, and the run must not create it.
            Registrieren(Path.Combine(strDaten, "fehlt"), strZeit)
            Aufrufen(svcTimer, "DoWork", Nothing, Nothing)
            Assert.False(Directory.Exists(Path.Combine(strDaten, "fehlt")))

            ' The folder and time both match. The log names the product group by the Bezeichnung
            ' inserted at 383.
            Registrieren(strDaten, strZeit)
            Aufrufen(svcTimer, "DoWork", Nothing, Nothing)
            Dim strLog As String = File.ReadAllText(Logdateien(strDaten).Single())
            Assert.Contains("Update der Produktgruppe: Gruppe 1", strLog)

            ' The second tick of the minute finds the run done today.
            Aufrufen(svcTimer, "DoWork", Nothing, Nothing)
            Assert.Equal(strLog, File.ReadAllText(Logdateien(strDaten).Single()))

            ' A folder without the database: the log says so.
            Registrieren(strLeer, strZeit)
            ' A fresh TimerService is used rather than svcTimer, which has already had today's
            ' run.
            Aufrufen(New SollaVo.TimerService(), "DoWork", Nothing, Nothing)
            Assert.Contains("Datenverzeichnis konnte nicht geöffnet werden!", File.ReadAllText(Logdateien(strLeer).Single()))
        Finally
            ' Removes the key even when an assertion fails, so no other test or later run sees
            ' these settings.
            Registry.LocalMachine.DeleteSubKeyTree(SollaVo.strRegSchluessel)
        End Try
    End Sub

    <Fact>
    Public Sub InstallUtilInstallsTheServiceThatTimerServiceRuns()
        Dim prcInstall As Process
        Dim siService As ServiceProcess.ServiceInstaller = New SollaVo.ProjectInstaller().Installers.OfType(Of ServiceProcess.ServiceInstaller)().Single()

        Assert.Equal(New SollaVo.TimerService().ServiceName, siService.ServiceName)

        ' installutil takes an argument that starts with "/" for an option, so the path is relative.
        prcInstall = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe SollaVo.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        ' Standard output is read to its end before WaitForExit, so a full pipe cannot block
        ' installutil while the test waits for it.
        Dim strAusgabe As String = prcInstall.StandardOutput.ReadToEnd()
        prcInstall.WaitForExit()
        Assert.Equal(0, prcInstall.ExitCode)
        Assert.Contains("OnAfterInstall", strAusgabe)
    End Sub
End Class
