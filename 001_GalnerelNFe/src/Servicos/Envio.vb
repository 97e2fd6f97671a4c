' Sends an invoice batch to the authorization web service, then queries the result using the
' receipt number the service returned. EnviarNotaVersao20Recibo posts the note XML, saves the raw
' reply and returns it as RetornoEnvioNFe. Each ConsultarReciboXmlVersao20 overload takes that
' reply, as a file or as an object, and reads nRec from it. It builds a version 4.00 consultation
' request and picks a return service from the state, the emission mode and the NFC-e flag. It then
' deserializes the reply, saves it and returns it. Environment, emission mode and certificate are
' fixed at construction and shared by every call.
Imports Galnerel.NFe.Envio
Imports Galnerel.NFe.Core
Imports System.Net
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.Services.Protocols
Namespace Servicos

Public Class Envio
    Private _Certificado As X509Certificate2
    Private _TipoAmbiente As TipoAmbiente
    Private _TipoEmissao As FormaEmissaoNFe

    ''' <summary>
    ''' Leaves _Certificado as Nothing, so the consultation methods fail in VerificaCertificado with
    ''' ArgumentException. tipoEmissao is passed ByRef but is only read.
    ''' </summary>
    Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByRef tipoEmissao As FormaEmissaoNFe)
        _TipoAmbiente = tipoAmbiente
        _TipoEmissao = tipoEmissao
    End Sub

    Public Sub New(ByVal tipoAmbiente As TipoAmbiente, certificado As X509Certificate2, ByRef tipoEmissao As FormaEmissaoNFe)
        _TipoAmbiente = tipoAmbiente
        _Certificado = certificado
        _TipoEmissao = tipoEmissao
    End Sub

    Public Sub New(ByVal tipoAmbiente As TipoAmbiente, caminhoCertificado As String, senha As String, ByRef tipoEmissao As FormaEmissaoNFe)
        _TipoAmbiente = tipoAmbiente
        ' Loads the certificate from a file with MachineKeySet, so the private key is placed in
        ' the machine key store.
        _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
        _TipoEmissao = tipoEmissao
    End Sub

    ''' <summary>
    ''' Rejects a missing certificate, one without a private key, or one outside its
    ''' NotBefore..NotAfter window at the current local time.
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

    ''' <summary>
    ''' Posts the note at caminhoNota to the authorization service for uf, using the NFC-e address
    ''' when EmitirNFCe is True. It writes the reply to caminhoParaSalvar and returns it
    ''' deserialized. That file is the input the first ConsultarReciboXmlVersao20 overload expects
    ''' as caminhoRecibo.
    ''' </summary>
    Public Function EnviarNotaVersao20Recibo(ByVal uf As SiglaUf, caminhoNota As String, caminhoParaSalvar As String, EmitirNFCe As Boolean) As RetornoEnvioNFe
        If File.Exists(caminhoParaSalvar) Then File.Delete(caminhoParaSalvar)
        Dim usableAddress = RetornarEnderecoServidor(uf, _TipoAmbiente, Consulta.Recepcao, Nothing, EmitirNFCe)
        ' ws is declared as Object, so the member calls on it are late-bound and resolved at run
        ' time.
        Dim ws As Object
        If _TipoEmissao = FormaEmissaoNFe.ContingenciaSVCRS And uf = SiglaUf.PR And EmitirNFCe = False Then
            ws = New webservice.NFeAutorizacao.NFeAutorizacao4(usableAddress)
        Else
            ws = New webservice.NFeAutorizacao.NFeAutorizacao4(usableAddress)
        End If
        ws.ClientCertificates.Add(_Certificado)
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(caminhoNota)
        ' ServicePointManager.SecurityProtocol is process-wide. Once one of these states sets it
        ' to TLS 1.2, it stays that way for later connections in the process, including calls for
        ' other states.
        If uf = SiglaUf.GO Or uf = SiglaUf.AC Or uf = SiglaUf.RN Or uf = SiglaUf.PB Or uf = SiglaUf.AL Or uf = SiglaUf.AP Or uf = SiglaUf.DF Or uf = SiglaUf.ES Or uf = SiglaUf.PI Or uf = SiglaUf.RJ Or uf = SiglaUf.RR Or uf = SiglaUf.RO Or uf = SiglaUf.SE Or uf = SiglaUf.TO Or uf = SiglaUf.SP Or uf = SiglaUf.SC Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        ws.SoapVersion = SoapProtocolVersion.Soap12
        Dim resultado = ws.nfeAutorizacaoLote(xmlDoc)
        ' Wraps the reply node in a new document with a UTF-8 declaration, so the saved file is a
        ' standalone XML document.
        Dim doc As New XmlDocument()
        doc.AppendChild(doc.CreateXmlDeclaration("1.0", "UTF-8", ""))
        Dim node As XmlNode = doc.ImportNode(resultado, True)
        doc.AppendChild(node)
        doc.Save(caminhoParaSalvar)
        Dim serialize = New XmlSerializer(GetType(RetornoEnvioNFe))
        Return serialize.Deserialize(New XmlNodeReader(resultado))

    End Function

    Public Function ConsultarReciboXmlVersao20(ByVal caminhoRecibo As String, caminhoSalvarRetorno As String, sigla As SiglaUf, EmitirNFCe As Boolean) As ReciboEnvio.RetornoConsultaReciboNFe
        VerificaCertificado()
        If File.Exists(caminhoSalvarRetorno) Then File.Delete(caminhoSalvarRetorno)
        Dim lote As RetornoEnvioNFe = Nothing
        Using fs As FileStream = File.OpenRead(caminhoRecibo)
            ' Reads the saved send reply back into RetornoEnvioNFe to reach its receipt data.
            lote = New XmlSerializer(GetType(RetornoEnvioNFe)).Deserialize(fs)
            fs.Close()
        End Using
        Dim rec As New ReciboEnvio.ConsultaReciboNFe()
        ' The consultation carries version 4.00 and the environment chosen at construction.
        rec.versao = "4.00"
        rec.tpAmb = _TipoAmbiente
        ' DirectCast throws InvalidCastException when the reply's Item holds any type other than
        ' InformacoesReciboRetorno.
        Dim infRec = DirectCast(lote.Item, InformacoesReciboRetorno)
        rec.nRec = infRec.nRec
        Dim stream As MemoryStream = New MemoryStream()
        Dim ser As New XmlSerializer(GetType(ReciboEnvio.ConsultaReciboNFe))
        Dim xmlns As New XmlSerializerNamespaces
        xmlns.Add("", "http://www.portalfiscal.inf.br/nfe")
        ser.Serialize(stream, rec, xmlns)
        ' Rewinds the stream so the serialized request is loaded from its first byte.
        stream.Position = 0
        Dim doc As New XmlDocument()

        doc.Load(stream)
        Dim usableAddress = RetornarEnderecoServidor(sigla, _TipoAmbiente, Consulta.RetornoRecepcao, Nothing, EmitirNFCe)
        Dim ws As Object
        ' Selects the return service. PR under SVCRS contingency for NF-e uses NFeRetAutorizacao,
        ' and other PR cases use the Paraná service. Other states use NFCeRetAutorizacao for NFC-e
        ' and NFeRetAutorizacao for NF-e, so sigla=SP with EmitirNFCe=True goes to
        ' NFCeRetAutorizacao.
        If _TipoEmissao = FormaEmissaoNFe.ContingenciaSVCRS And sigla = SiglaUf.PR And EmitirNFCe = False Then
            ws = New webservice.NFeRetAutorizacao.NFeRetAutorizacao4(usableAddress)
        Else
            If sigla = SiglaUf.PR Then
                If EmitirNFCe Then
                    ws = New webservice.NFeRetAutorizacaoParana4.NFeRetAutorizacao4(usableAddress)
                Else
                    ws = New webservice.NFeRetAutorizacaoParana4.NFeRetAutorizacao4(usableAddress)
                End If
            Else
                If EmitirNFCe Then
                    ws = New webservice.NFCeRetAutorizacao.NFeRetAutorizacao4(usableAddress)
                Else
                    ws = New webservice.NFeRetAutorizacao.NFeRetAutorizacao4(usableAddress)
                End If
            End If

        End If
        ws.ClientCertificates.Add(_Certificado)
        ws.SoapVersion = SoapProtocolVersion.Soap12
        Dim resultado = ws.nfeRetAutorizacaoLote(doc)
        Dim serializer As New XmlSerializer(GetType(ReciboEnvio.RetornoConsultaReciboNFe))
        ' Deserializes before saving, so a reply that fails to deserialize throws and no file is
        ' written.
        Dim returnAsObj = serializer.Deserialize(New XmlNodeReader(resultado))
        Dim xmlRet As New XmlDocument()
        xmlRet.AppendChild(xmlRet.CreateXmlDeclaration("1.0", "UTF-8", ""))
        Dim node As XmlNode = xmlRet.ImportNode(resultado, True)
        xmlRet.AppendChild(node)
        xmlRet.Save(caminhoSalvarRetorno)
        Return returnAsObj
    End Function
    ''' <summary>
    ''' Same consultation as the file overload, but takes the send reply as an object, so no receipt
    ''' file is read.
    ''' </summary>
    Public Function ConsultarReciboXmlVersao20(ByVal recibo As RetornoEnvioNFe, caminhoSalvarRetorno As String, sigla As SiglaUf, EmitirNFCe As Boolean) As _
        ReciboEnvio.RetornoConsultaReciboNFe
        VerificaCertificado()
        If File.Exists(caminhoSalvarRetorno) Then File.Delete(caminhoSalvarRetorno)
        Dim rec As New ReciboEnvio.ConsultaReciboNFe()
        rec.versao = "4.00"
        rec.tpAmb = _TipoAmbiente
        Dim infRec = DirectCast(recibo.Item, InformacoesReciboRetorno)
        rec.nRec = infRec.nRec
        Dim stream As MemoryStream = New MemoryStream()
        Dim ser As New XmlSerializer(GetType(ReciboEnvio.ConsultaReciboNFe))
        Dim xmlns As New XmlSerializerNamespaces
        xmlns.Add("", "http://www.portalfiscal.inf.br/nfe")
        ser.Serialize(stream, rec, xmlns)
        stream.Position = 0
        Dim doc As New XmlDocument()

        doc.Load(stream)
        Dim usableAddress = RetornarEnderecoServidor(sigla, _TipoAmbiente, Consulta.RetornoRecepcao, Nothing, EmitirNFCe)
        Dim ws As Object
        ' Outside PR this overload uses NFeRetAutorizacao whatever EmitirNFCe is. For example,
        ' sigla=SP with EmitirNFCe=True reaches NFeRetAutorizacao here but NFCeRetAutorizacao in
        ' the file overload.
        If _TipoEmissao = FormaEmissaoNFe.ContingenciaSVCRS And sigla = SiglaUf.PR And EmitirNFCe = False Then
            ws = New webservice.NFeRetAutorizacao.NFeRetAutorizacao4(usableAddress)
        Else
            If sigla = SiglaUf.PR Then
                ws = New webservice.NFeRetAutorizacaoParana4.NFeRetAutorizacao4(usableAddress)
            Else
                ws = New webservice.NFeRetAutorizacao.NFeRetAutorizacao4(usableAddress)
            End If
        End If
        ws.ClientCertificates.Add(_Certificado)
        ws.SoapVersion = SoapProtocolVersion.Soap12
        Dim resultado = ws.nfeRetAutorizacaoLote(doc)
        Dim serializer As New XmlSerializer(GetType(ReciboEnvio.RetornoConsultaReciboNFe))
        ' As in the other overload, a deserialization failure throws before caminhoSalvarRetorno
        ' is written.
        Dim returnAsObj = serializer.Deserialize(New XmlNodeReader(resultado))
        Dim xmlRet As New XmlDocument()
        xmlRet.AppendChild(xmlRet.CreateXmlDeclaration("1.0", "UTF-8", ""))
        Dim node As XmlNode = xmlRet.ImportNode(resultado, True)
        xmlRet.AppendChild(node)
        xmlRet.Save(caminhoSalvarRetorno)
        Return returnAsObj
    End Function

End Class
End Namespace
