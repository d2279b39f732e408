Imports System.Xml.Serialization

' The RENBEDOR server's result types, as its service description names them. The stand-in server
' in stubs/RENBEDORServer compiles this file too, so both sides speak the same contract.

<XmlType([Namespace]:="http://tempuri.org/")> _
Public Class UpdateWebServStart
    Public strIntern As String
End Class

<XmlType([Namespace]:="http://tempuri.org/")> _
Public Class UpdateWebDetail
    Public strMeldung As String
    Public dsServerDaten As DataSet
End Class

<XmlType([Namespace]:="http://tempuri.org/")> _
Public Class LizenzWebDetail
    Public strMeldung As String
    Public strLizenzkeyZusatz As String
    Public strFreischaltkey As String
End Class

<XmlType([Namespace]:="http://tempuri.org/")> _
Public Class CheckLizenzDetail
    Public strMeldung As String
    Public datStichdatum As DateTime
    Public datLetztesStichdatum As DateTime
End Class

<XmlType([Namespace]:="http://tempuri.org/")> _
Public Class CheckAppLizenzDetail
    Public strMeldung As String
    Public datStichdatum As DateTime
End Class
