Imports System.Data.OleDb

''' <summary>
''' The local check of a licence's keys, and the licence writes into RENBEDOR3.fgd.
''' The maker's key scheme is not part of this code, so the check accepts no key: bolGueltig stays
''' False for every key, and a missing Lizenzkey is named in strMeldung. UpdateWebStart therefore
''' logs every licence as invalid and runs the content update of its product group only.
''' </summary>
Module modLizenz

    Public Structure LizenzDetail
        Public strMeldung As String
        Public bolGueltig As Boolean
        Public intLizenzart As Long
        Public intHDNrGesamt As Long
        Public datGueltigBis As DateTime
    End Structure

    Public Structure AppLizenzDetail
        Public strMeldung As String
        Public bolGueltig As Boolean
        Public intLizenzart As Long
        Public intHDNrGesamt As Long
    End Structure

    Public Function GetLizenzGesamtDetail(ByVal strName As String, ByVal strOrt As String, ByVal strLizenzkey As String, ByVal strRegistrierung As String, ByVal strFreischaltung As String, ByVal strLizenzkeyZusatz As String) As LizenzDetail
        Dim deag As New LizenzDetail

        deag.strMeldung = strLizenzkeyMeldung(strLizenzkey)
        Return deag
    End Function

    Public Function GetAppLizenzGesamtDetail(ByVal strName As String, ByVal strOrt As String, ByVal strLizenzkey As String, ByVal strRegistrierung As String, ByVal strFreischaltung As String) As AppLizenzDetail
        Dim deag As New AppLizenzDetail

        deag.strMeldung = strLizenzkeyMeldung(strLizenzkey)
        Return deag
    End Function

    Private Function strLizenzkeyMeldung(ByVal strLizenzkey As String) As String
        If strLizenzkey = "" Then
            Return "Kein Lizenzkey vorhanden"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Stores the server's licence-key addition in the row of staLizenzen with these keys. True
    ''' when a row was written.
    ''' </summary>
    Public Function WriteLizenzZusatzUpdate(ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strLizenzkeyZusatz As String) As Boolean
        Return LizenzSchreiben("UPDATE staLizenzen SET LizenzkeyZusatz = ? WHERE Lizenzkey = ? AND Registrierung = ?", strLizenzkeyZusatz, strLizenzkey, strRegistrierkey) > 0
    End Function

    ''' <summary>
    ''' Stores the server's new Freischaltung in the row of staLizenzen with this name, place and
    ''' keys. True when a row was written.
    ''' </summary>
    Public Function WriteLizenzUpdate(ByVal strName As String, ByVal strOrt As String, ByVal strMachineID As String, ByVal strLizenzkey As String, ByVal strRegistrierkey As String, ByVal strFreischaltkey As String) As Boolean
        Return LizenzSchreiben("UPDATE staLizenzen SET Freischaltung = ? WHERE Name = ? AND Ort = ? AND Lizenzkey = ? AND Registrierung = ?", strFreischaltkey, strName, strOrt, strLizenzkey, strRegistrierkey) > 0
    End Function

    Public Sub SetDBLastUpdateDatum(ByVal strIDLizenzen As String, ByVal datDatum As DateTime)
        LizenzSchreiben("UPDATE staLizenzen SET LetztesUpdate = ? WHERE IDLizenzen = ?", datDatum, strIDLizenzen)
    End Sub

    Public Sub SetDBLastAppUpdateDatum(ByVal strIDAppLizenzen As String, ByVal datDatum As DateTime)
        LizenzSchreiben("UPDATE staAppLizenzen SET LetztesUpdate = ? WHERE IDAppLizenzen = ?", datDatum, strIDAppLizenzen)
    End Sub

    ''' <summary>
    ''' Runs strSQL on strConnectionWrite with the values for its "?" in order; returns the number
    ''' of rows written.
    ''' </summary>
    Private Function LizenzSchreiben(ByVal strSQL As String, ByVal ParamArray objWerte() As Object) As Integer
        Using dcnLizenz As New OleDbConnection(strConnectionWrite)
            dcnLizenz.Open()
            Using cmdLizenz As New OleDbCommand(strSQL, dcnLizenz)
                For Each objWert As Object In objWerte
                    cmdLizenz.Parameters.AddWithValue("?", objWert)
                Next
                Return cmdLizenz.ExecuteNonQuery()
            End Using
        End Using
    End Function
End Module
