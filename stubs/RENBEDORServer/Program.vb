' Stand-in for the RENBEDOR server, which can't be had here: an ASP.NET Core program that answers
' the SOAP contract of the client proxy src/RENBEDORService.vb (document/literal, SoapCore).
' Its store is a folder of DataSet XML files, each written with its schema:
'   <IDProduktgruppe>.xml  the tables of one product group, sent by UpdateServerDaten
'   Einzel.xml             the single-licence catalogue, sent for the empty product group
'   Woerterbuch.xml        staWoerterbuchProduktion with its terms and links, sent by UpdateWBDaten
' It stands in for a licence server too, and so always refuses: CheckLizenz, CheckAppLizenz,
' CheckLicenseZusatz and ReAktivateLicense answer with a strMeldung.
' Start: dotnet run --project stubs/RENBEDORServer -- --urls http://127.0.0.1:8733 --Daten FOLDER
'        [--Softwareversion 1.0]
Imports System.Globalization
Imports System.IO
Imports System.ServiceModel
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.Extensions.DependencyInjection
Imports SoapCore

<ServiceContract([Namespace]:="http://tempuri.org/")>
Public Interface IRENBEDORService
    <OperationContract(Action:="http://tempuri.org/UpdateStart")>
    Function UpdateStart(strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String, dsClientInfo As ClientDataSet) As UpdateWebServStart
    <OperationContract(Action:="http://tempuri.org/CheckSoftware")>
    Function CheckSoftware(intSoftware As Integer) As Double
    <OperationContract(Action:="http://tempuri.org/UpdateEnde")>
    Sub UpdateEnde(strIDGUID As String, strErgebnis As String, strMeldung As String)
    <OperationContract(Action:="http://tempuri.org/CheckLicenseZusatz")>
    Function CheckLicenseZusatz(strName As String, strOrt As String, strLizenzkey As String) As LizenzWebDetail
    <OperationContract(Action:="http://tempuri.org/ReAktivateLicense")>
    Function ReAktivateLicense(strName As String, strOrt As String, strLizenzkey As String, strRegistrierkey As String) As LizenzWebDetail
    <OperationContract(Action:="http://tempuri.org/CheckLizenz")>
    Function CheckLizenz(datStichdatum As DateTime, datLetztesStichdatum As DateTime, strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String) As CheckLizenzDetail
    <OperationContract(Action:="http://tempuri.org/CheckAppLizenz")>
    Function CheckAppLizenz(strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String) As CheckAppLizenzDetail
    <OperationContract(Action:="http://tempuri.org/UpdateServerDaten")>
    Function UpdateServerDaten(strIDProduktgruppe As String, datStichdatum As DateTime, datLetztesStichdatum As DateTime, strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String) As UpdateWebDetail
    <OperationContract(Action:="http://tempuri.org/UpdateWBDaten")>
    Function UpdateWBDaten(strIDWoerterbuchProduktion As String, datStichdatum As DateTime, datLetztesStichdatum As DateTime, strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String, bolProduktionen As Boolean) As UpdateWebDetail
End Interface

''' <summary>
''' A DataSet parameter as the client sends it: its schema, then its diffgram. (SoapCore hands a
''' DataSet parameter in as Nothing.)
''' </summary>
Public Class ClientDataSet
    Implements Xml.Serialization.IXmlSerializable

    Public ReadOnly dsDaten As New DataSet

    Public Function GetSchema() As Xml.Schema.XmlSchema Implements Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(reader As Xml.XmlReader) Implements Xml.Serialization.IXmlSerializable.ReadXml
        reader.ReadStartElement()
        dsDaten.ReadXmlSchema(reader)
        dsDaten.ReadXml(reader, XmlReadMode.DiffGram)
        reader.ReadEndElement()
    End Sub

    Public Sub WriteXml(writer As Xml.XmlWriter) Implements Xml.Serialization.IXmlSerializable.WriteXml
        dsDaten.WriteXml(writer, XmlWriteMode.DiffGram)
    End Sub
End Class

Public Class RENBEDORService
    Implements IRENBEDORService

    Private Const strAbgelehnt As String = "Die Lizenz wurde vom Server abgelehnt."
    Private ReadOnly strDaten As String
    Private ReadOnly dblSoftwareversion As Double

    Public Sub New(strDatenordner As String, dblVersion As Double)
        strDaten = strDatenordner
        dblSoftwareversion = dblVersion
    End Sub

    Public Function UpdateStart(strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String, dsClientInfo As ClientDataSet) As UpdateWebServStart Implements IRENBEDORService.UpdateStart
        Dim structStart As New UpdateWebServStart With {.strIntern = Guid.NewGuid().ToString()}
        Console.WriteLine("UpdateStart {0} {1} {2}: {3} Angaben", structStart.strIntern, strName, strMachineID, dsClientInfo.dsDaten.Tables("ClientInfo").Rows.Count)
        Return structStart
    End Function

    Public Function CheckSoftware(intSoftware As Integer) As Double Implements IRENBEDORService.CheckSoftware
        Return dblSoftwareversion
    End Function

    Public Sub UpdateEnde(strIDGUID As String, strErgebnis As String, strMeldung As String) Implements IRENBEDORService.UpdateEnde
        Console.WriteLine("UpdateEnde {0}: {1}", strIDGUID, strErgebnis)
    End Sub

    Public Function CheckLicenseZusatz(strName As String, strOrt As String, strLizenzkey As String) As LizenzWebDetail Implements IRENBEDORService.CheckLicenseZusatz
        Return New LizenzWebDetail With {.strMeldung = strAbgelehnt}
    End Function

    Public Function ReAktivateLicense(strName As String, strOrt As String, strLizenzkey As String, strRegistrierkey As String) As LizenzWebDetail Implements IRENBEDORService.ReAktivateLicense
        Return New LizenzWebDetail With {.strMeldung = strAbgelehnt}
    End Function

    Public Function CheckLizenz(datStichdatum As DateTime, datLetztesStichdatum As DateTime, strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String) As CheckLizenzDetail Implements IRENBEDORService.CheckLizenz
        Return New CheckLizenzDetail With {.strMeldung = strAbgelehnt}
    End Function

    Public Function CheckAppLizenz(strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String) As CheckAppLizenzDetail Implements IRENBEDORService.CheckAppLizenz
        Return New CheckAppLizenzDetail With {.strMeldung = strAbgelehnt}
    End Function

    ''' <summary>
    ''' The tables that the store holds for the product group, or for the empty product group the
    ''' single-licence catalogue.
    ''' </summary>
    Public Function UpdateServerDaten(strIDProduktgruppe As String, datStichdatum As DateTime, datLetztesStichdatum As DateTime, strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String) As UpdateWebDetail Implements IRENBEDORService.UpdateServerDaten
        Dim strDatei As String = If(String.IsNullOrEmpty(strIDProduktgruppe), "Einzel", Path.GetFileName(strIDProduktgruppe))
        Return Lesen(strDatei, "Keine Daten zur Produktgruppe " & strIDProduktgruppe)
    End Function

    ''' <summary>
    ''' With bolProduktionen the productions of the dictionary, else the terms and links of the
    ''' production strIDWoerterbuchProduktion.
    ''' </summary>
    Public Function UpdateWBDaten(strIDWoerterbuchProduktion As String, datStichdatum As DateTime, datLetztesStichdatum As DateTime, strName As String, strOrt As String, strMachineID As String, strLizenzkey As String, strRegistrierkey As String, strFreischaltkey As String, bolProduktionen As Boolean) As UpdateWebDetail Implements IRENBEDORService.UpdateWBDaten
        Dim aktDetail As UpdateWebDetail = Lesen("Woerterbuch", "Keine Wörterbuchdaten")
        Dim dsWB As DataSet = aktDetail.dsServerDaten

        If dsWB Is Nothing Then
            Return aktDetail
        End If
        If bolProduktionen Then
            dsWB.Tables.Remove("staWoerterbuchProduktionInhalt")
            dsWB.Tables.Remove("staWoerterbuchProduktionLinks")
        Else
            dsWB.Tables.Remove("staWoerterbuchProduktion")
            For Each dtDetail As DataTable In dsWB.Tables
                For Each drDetail As DataRow In dtDetail.Select("IDWoerterbuchProduktion <> '" & strIDWoerterbuchProduktion.Replace("'", "''") & "'")
                    drDetail.Delete()
                Next
            Next
            dsWB.AcceptChanges()
        End If
        Return aktDetail
    End Function

    Private Function Lesen(strDatei As String, strFehlt As String) As UpdateWebDetail
        Dim strPfad As String = Path.Combine(strDaten, strDatei & ".xml")
        Dim aktDetail As New UpdateWebDetail With {.strMeldung = ""}

        If Not File.Exists(strPfad) Then
            aktDetail.strMeldung = strFehlt
            Return aktDetail
        End If
        aktDetail.dsServerDaten = New DataSet()
        aktDetail.dsServerDaten.ReadXml(strPfad, XmlReadMode.ReadSchema)
        Return aktDetail
    End Function
End Class

Module Program
    Sub Main(args As String())
        Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder(args)
        Dim strVersion As String = If(builder.Configuration("Softwareversion"), "1.0")

        builder.Services.AddSoapCore()
        builder.Services.AddSingleton(Of IRENBEDORService)(New RENBEDORService(builder.Configuration("Daten"), Double.Parse(strVersion, CultureInfo.InvariantCulture)))
        Dim app As WebApplication = builder.Build()
        DirectCast(app, IApplicationBuilder).UseSoapEndpoint(Of IRENBEDORService)("/RENBEDORService.asmx", New SoapEncoderOptions(), SoapSerializer.XmlSerializer)
        app.Run()
    End Sub
End Module
