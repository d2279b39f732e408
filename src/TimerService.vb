' Runs as a Windows service that checks, on a 30-second timer, whether the current time matches a
' configured update time, and then runs an update at most once per day and logs its output in the
' database folder. Main hands the service to ServiceBase.Run, OnStart starts the timer, and DoWork
' handles each tick. The ticks share instance fields: a busy flag, a writeable flag and the day of
' the last run.
Imports System
Imports System.Data.OleDb
Imports System.Management

Public Class TimerService
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Die Designer-Komponente wird für das Komponentendesign benötigt.
    Private components As System.ComponentModel.IContainer

#Region " Generierter Code - wird vom Komponenten-Designer gepflegt "

    'Der Designer wird für den Objektkatalog benötigt.
    'Das Verändern mit anderen Editoren kann dazu führen 
    'dass der Designer versagt.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'TimerService
        '
        Me.ServiceName = "SollaVo"

    End Sub

    'Der Dispose-Overrides wird für das Säubern der Komponentliste verwendet.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ' Der Haupteinstiegspunkt des Prozesses
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Es können mehr als ein Diesnt als Service im selben prozess ablaufen. Danach
        ' in Eine Zeile hinzufügen, um einen neuen Dienst zu erstellen
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TimerService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary>
    ''' With 30000 ms, a matching minute usually gets two ticks, so DoWork needs its day check to
    ''' keep the second tick from repeating the update.
    ''' </summary>
    Private WithEvents ServiceTimer As New System.Timers.Timer(30000)
    Dim bolInArbeit As Boolean
    Dim bolWriteable As Boolean
    Dim strStartime As String
    Dim strLastday As String

#Region "Starten des Services"
    Protected Overrides Sub OnStart(ByVal args() As String)
        ServiceTimer.Start()
        dblSoftwareVersion = 1.0
        bolInArbeit = False
    End Sub
#End Region

#Region "Beenden des Services"
    Protected Overrides Sub OnStop()
        ServiceTimer.Stop()
    End Sub
#End Region

#Region "Timer"
    Private Sub DoWork(ByVal sender As Object, _
        ByVal e As System.Timers.ElapsedEventArgs) Handles ServiceTimer.Elapsed

        Dim strAusgabe As String
        Dim blnOk As Boolean
        Dim dtmLastWriteTime As DateTime

        ' Elapsed can fire again before an earlier DoWork returns, so this flag makes such a tick
        ' do nothing.
        If bolInArbeit = True Then
            Exit Sub
        End If

        bolInArbeit = True
        ' Catch writes a log only if this flag is set, which happens only after the folder passes
        ' CheckWriteAble.
        bolWriteable = False

        Try

            strSYSDBPfad = RegDatenlesen()
            If strSYSDBPfad = "" Then
                bolInArbeit = False
                Exit Sub
            End If

            If CheckWriteAble(strSYSDBPfad, "") = False Then
                bolInArbeit = False
                Exit Sub
            End If

            bolWriteable = True

            strStartime = RegDatenlesenUpdateTime()

            If strStartime = "" Then
                bolInArbeit = False
                Exit Sub
            End If

            dtmLastWriteTime = Now()

            ' This is an exact string comparison, so the stored time must be four digits, such as
            ' "0230". A new DateTimeFormatInfo keeps the output independent of the service's
            ' culture.
            If strStartime <> dtmLastWriteTime.ToString("HHmm", New System.Globalization.DateTimeFormatInfo) Then
                ' Exiting inside Try still runs Finally, which clears the busy flag.
                Exit Sub
            End If

            ' At 02:30:10 the update runs and sets strLastday to that day. At 02:30:40 HHmm still
            ' matches, but the day is equal, so the tick exits. strLastday lives only in memory,
            ' so a service restart clears it.
            If strLastday <> "" Then
                If strLastday = dtmLastWriteTime.ToString("yyMMdd", New System.Globalization.DateTimeFormatInfo) Then
                    Exit Sub
                End If
            End If

            GetProxydaten()

            SetConnectionString(strSYSDBPfad)

            UpdateWebStart(strAusgabe, blnOk)

            WriteLog(strAusgabe, strSYSDBPfad & "\RENBEDORService" & dtmLastWriteTime.ToString("yyMMddHHmm", New System.Globalization.DateTimeFormatInfo) & ".log")

            ' This is set only after UpdateWebStart and WriteLog return. If either throws, a later
            ' tick in the same minute tries again.
            strLastday = dtmLastWriteTime.ToString("yyMMdd", New System.Globalization.DateTimeFormatInfo)

        Catch ex As Exception
            If bolWriteable = True Then
                dtmLastWriteTime = Now()
                WriteLog(ex.Message, strSYSDBPfad & "\RENBEDORService" & dtmLastWriteTime.ToString("yyMMddHHmm", New System.Globalization.DateTimeFormatInfo) & ".log")
            End If
        Finally
            bolInArbeit = False

        End Try
    End Sub
#End Region

End Class
