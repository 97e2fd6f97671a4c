' Builds a download request for electronic invoices, sends it to a SOAP web service over a
' connection authenticated by a client certificate, and writes each step's XML to disk.
' GerarXmlDownload serializes the request object to a file. DownloadNotas loads such a file, posts
' it using SOAP 1.2, and saves a document that holds both the request and the reply. It returns
' the reply as an object. Both methods validate the certificate first, and a proxy set through
' SetProxy is used only by DownloadNotas.
Imports Galnerel.NFe.Core
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.Services.Protocols

Namespace Servicos

Public Class DownloadNota
    ''' <summary>
    ''' Client certificate attached to the web service call. It is set by the constructor and
    ''' checked by VerificaCertificado.
    ''' </summary>
    Private _Certificado As X509Certificate2
    Private _TipoAmbiente As TipoAmbiente
    Private _Proxy As WebProxy = Nothing

    Public Sub SetProxy(ByVal proxy As WebProxy)
        _Proxy = proxy
    End Sub
    ''' <summary>
    ''' When certificadoA3 is supplied, the path and password are ignored and that certificate is
    ''' wrapped. Otherwise the file is loaded with MachineKeySet, so the private key goes to the
    ''' machine key store.
    ''' </summary>
    Public Sub New(ByVal TipoAmbiente As TipoAmbiente, caminhoCertificado As String, senhaCertificado As String, Optional ByVal certificadoA3 As X509Certificate = Nothing)
        _TipoAmbiente = TipoAmbiente
        If certificadoA3 Is Nothing Then
            _Certificado = New X509Certificate2(caminhoCertificado, senhaCertificado, X509KeyStorageFlags.MachineKeySet)
        Else
            _Certificado = New X509Certificate2(certificadoA3)
        End If
    End Sub

    ''' <summary>
    ''' Throws in three cases: there is no certificate, it lacks a private key, or the current local
    ''' time falls outside NotBefore..NotAfter. For example, a NotAfter of yesterday raises
    ''' CertificadoExpiradoException.
    ''' </summary>
    Private Sub VerificaCertificado()
        If _Certificado Is Nothing Then
            Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
        End If
        If Not _Certificado.HasPrivateKey Then
            Throw New CertificadoInvalidoException
        End If
        If _Certificado.NotAfter < DateTime.Now Or _Certificado.NotBefore > DateTime.Now Then
            Throw New Core.CertificadoExpiradoException
        End If
    End Sub
    Public Sub GerarXmlDownload(ByVal idLote As Long, ByVal xmlDownload As DownloadNotaEletronica.TDownloadNFe, ByVal SavePath As String)
        VerificaCertificado()
        ' Removing the old file first means a later failure leaves no earlier result at SavePath.
        If File.Exists(SavePath) Then File.Delete(SavePath)
        Dim ser As New Serialization.XmlSerializer(GetType(DownloadNotaEletronica.TDownloadNFe))
        Dim stream As New MemoryStream
        Dim xns As New XmlSerializerNamespaces
        ' An empty prefix makes the NF-e namespace the default, so elements are written
        ' unprefixed.
        xns.Add("", "http://www.portalfiscal.inf.br/nfe")
        ser.Serialize(stream, xmlDownload, xns)
        ' Rewinds the stream so XmlDocument.Load reads what was just written from the start.
        stream.Position = 0
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(stream)
        ' Sets the declaration to UTF-8 to match the encoding the writer uses.
        If xmlDoc.FirstChild.NodeType = XmlNodeType.XmlDeclaration Then
            DirectCast(xmlDoc.FirstChild, XmlDeclaration).Encoding = "UTF-8"
        End If
        Using writer As New FullEndingXmlTextWritter(SavePath, Encoding.UTF8)
            xmlDoc.Save(writer)
            writer.Close()
        End Using
    End Sub
    Public Function DownloadNotas(ByVal uf As SiglaUf, tipoAmbienteDownload As TipoAmbienteDonwload, caminhoXmlEnvioDownload As String, SavePath As String) As DownloadNotaEletronica.TRetDownloadNFe
        VerificaCertificado()
        If File.Exists(SavePath) Then File.Delete(SavePath)
        ' The address is looked up for AN whatever uf is. The uf value only reaches the header as
        ' cUF.
        Dim usableAddress = RetornarEnderecoServidor(SiglaUf.AN, _TipoAmbiente, Consulta.Download, tipoAmbienteDownload, False)
        Dim ws As New download.br.gov.fazenda.sefazvirtual.www.NfeDownloadNF(usableAddress)
        ws.nfeCabecMsgValue = New download.br.gov.fazenda.sefazvirtual.www.nfeCabecMsg
        ' cUF carries the numeric value of the SiglaUf member as text.
        ws.nfeCabecMsgValue.cUF = CInt(uf).ToString
        ws.nfeCabecMsgValue.versaoDados = "1.00"
        ws.ClientCertificates.Add(_Certificado)
        If Not _Proxy Is Nothing Then
            ws.Proxy = _Proxy
        End If
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(caminhoXmlEnvioDownload)
        ' SOAP 1.2 is set before the call is made.
        ws.SoapVersion = SoapProtocolVersion.Soap12
        Dim resultado = ws.nfeDownloadNF(xmlDoc)

        Dim xmlRet As New XmlDocument()
        xmlRet.AppendChild(xmlRet.CreateXmlDeclaration("1.0", "UTF-8", ""))
        ' The saved file wraps the original downloadNFe request and the service reply under one
        ' retDownloadNFe element.
        Dim newElemRet = xmlRet.CreateNode(XmlNodeType.Element, "retDownloadNFe", "http://www.portalfiscal.inf.br/nfe")

        Dim newElemDown = xmlDoc.GetElementsByTagName("downloadNFe")
        Dim noDownload = xmlRet.ImportNode(newElemDown.Item(0), True)

        Dim noRetorno As XmlNode = xmlRet.ImportNode(resultado, True)
        newElemRet.AppendChild(noDownload)
        newElemRet.AppendChild(noRetorno)
        xmlRet.AppendChild(newElemRet)
        xmlRet.Save(SavePath)
        Dim serialize = New XmlSerializer(GetType(DownloadNotaEletronica.TRetDownloadNFe))
        ' Only the reply is deserialized and returned. The file on disk also holds the request.
        Return serialize.Deserialize(New XmlNodeReader(resultado))
    End Function
End Class
End Namespace
