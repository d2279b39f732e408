Module modSetConnectionString

    ''' <summary>
    ''' Fills the connection-string globals in modGlobals, which stay Nothing until this runs.
    ''' strPfad is the folder without a trailing backslash, because one is added: "C:\Daten" gives
    ''' "C:\Daten\RENBEDOR3.fgd".
    ''' </summary>
    Public Sub SetConnectionString(ByVal strPfad As String)

        ' Unlike the other seven strings, this one sets no Jet locking mode, so the provider
        ' default applies.
        strConnectionRead = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Data Source='" & strPfad & "\RENBEDOR3.fgd';"
        ' Locking Mode=0 selects Jet page-level locking.
        strConnectionIndexRead = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\FSVIG.fgd';"
        strConnectionSeitenIndexRead = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\FSVIS.fgd';"
        strConnectionWBRead = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\FSVWB.fgd';"

        ' Each read and write pair points at the same file. Only the RENBEDOR3 pair differs, and only
        ' by the locking mode.
        strConnectionWrite = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\RENBEDOR3.fgd';"
        strConnectionIndexWrite = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\FSVIG.fgd';"
        strConnectionSeitenIndexWrite = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\FSVIS.fgd';"
        strConnectionWBWrite = "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:Database Password='DB_PASSWORD_PLACEHOLDER';Jet OLEDB:Database Locking Mode=0;Data Source='" & strPfad & "\FSVWB.fgd';"

    End Sub
End Module
