Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports Galnerel.NFe.Core
Imports Galnerel.NFe.Cancelamento
Imports Galnerel.NFe.Inutilizacao
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

Namespace Servicos
  ''' <summary>
  ''' Classe que contém todos os metodos relacionados ao Cancelamento de notas fiscais eletronicas 
  ''' </summary>
  Public Class Cancelamento

    Private _Certificado As X509Certificate2
    ''' <summary>
    ''' Stays Nothing when only the environment is passed; VerificaCertificado then throws
    ''' ArgumentException.
    ''' </summary>
    Private _TipoAmbiente As Core.TipoAmbiente


    ''' <summary>
    ''' Contrutor da classe. Instanciamos a classe passando um tipo de ambiente e configurando o certificado posteriormente
    ''' </summary>
    ''' <param name="tipoAmbiente">Tipo Ambiente</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal tipoAmbiente As Core.TipoAmbiente)
      _TipoAmbiente = tipoAmbiente
    End Sub

    ''' <summary>
    ''' Contrutor da classe. Instanciamos a classe passando um certificado digital já configurado e um tipo de ambiente 
    ''' </summary>
    ''' <param name="certificado">Um certificado já carregado na memória do computador</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal tipoAmbiente As Core.TipoAmbiente, ByVal certificado As X509Certificates.X509Certificate2)
      _TipoAmbiente = tipoAmbiente
      _Certificado = certificado
    End Sub

    ''' <summary>
    ''' Contrutor da classe. Instanciamos a classe passando um certificado digital já configurado e um tipo de ambiente 
    ''' </summary>
    ''' <param name="caminhoCertificado">Caminho para o certificado Digital que será usado na assinatura digital</param>
    ''' <param name="senha">Senha de acesso ao certificado digital</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal tipoAmbiente As Core.TipoAmbiente, ByVal caminhoCertificado As String, ByVal senha As String)
      _TipoAmbiente = tipoAmbiente
      _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
    End Sub

    ''' <summary>
    ''' Verifica se o objeto certificado está disponível
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerificaCertificado()
      ' Throws when the certificate is missing, has no private key, or lies outside its validity
      ' window; each public method calls this before deleting any file.
      If _Certificado Is Nothing Then Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
      If _Certificado.HasPrivateKey = False Then
        Throw New CertificadoInvalidoException
      End If
      If _Certificado.NotAfter < Date.Now Or _Certificado.NotBefore > Date.Now Then
        Throw New CertificadoExpiradoException()
      End If
    End Sub

    ''' <summary>
    ''' Cancela uma nota fiscal eletronica a partir da chave da NFe versão 2.00
    ''' </summary>
    ''' <param name="siglaUf">Sigla do estado para o qual a informação será enviada</param>
    ''' <param name="informacoesCancelamento">Informações sobre o cancelamento, Protocolo e Chave de Acesso no modelo, serie e numero da nota a ser cancelada</param>
    ''' <param name="caminhoSalvarRecibo">Caminho em que o recibo de cancelamento deverá ser salvo em caso de sucesso</param>
    ''' <param name="isNFCe">Requisita o serviço de cancelamento para o modelo de nota fiscal eletrônica NFCe (Modelo 65)</param>
    ''' <returns>RetornoCancelamentoNFe contendo o resultado do cancelamento</returns>
    ''' <remarks></remarks>
    Public Function CancelarNotaVersao20(ByVal siglaUf As SiglaUf, ByVal informacoesCancelamento As InformacoesCancelamentoNFe, ByVal caminhoSalvarRecibo As String, Optional ByVal isNFCe As Boolean = False) As RetornoCancelamentoNFe
      VerificaCertificado()

      ' This callback is process-wide in ServicePointManager and accepts a server certificate only
      ' with no SSL policy errors, for every HTTPS call in the process.
      System.Net.ServicePointManager.ServerCertificateValidationCallback = _
      Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None
      ' The old receipt is deleted before the call, so if signing, sending or parsing throws, no
      ' file remains at caminhoSalvarRecibo.
      If File.Exists(caminhoSalvarRecibo) Then File.Delete(caminhoSalvarRecibo)

      '* Instanciamos a classe de serialização do XML
      Dim cancelamentoNFeLeiaute As New CancelamentoNFe
      '* Configuramos o objeto de serialização XML
      cancelamentoNFeLeiaute.infCanc = informacoesCancelamento
      cancelamentoNFeLeiaute.versao = "2.00"

      '* Declaramos o  XmlSerialier do tipo CancelamentoNFe
      Dim serializadorCancelamento As New System.Xml.Serialization.XmlSerializer(GetType(CancelamentoNFe))
      Dim memoryStream As New MemoryStream

      '* ADICIONAMOS OS NAMESPACES NO XML, RESOLVENDO A QUESTÃO DO ns1
      Dim xmlNameSpace As New XmlSerializerNamespaces
      ' Passing an explicit namespace list also stops XmlSerializer from adding its default xsi
      ' and xsd declarations.
      xmlNameSpace.Add("", "http://www.portalfiscal.inf.br/nfe")

      serializadorCancelamento.Serialize(memoryStream, cancelamentoNFeLeiaute, xmlNameSpace)

      ' Rewind after Serialize, otherwise Load reads from the end and finds no root element.
      memoryStream.Position = 0
      '* pegamos o nó do xml que será assinado
      Dim xmlPai As New XmlDocument()
      xmlPai.Load(memoryStream)

      '* Criamos a assinatura
      Dim assinado As New Assinatura(_Certificado)
      ' cancNFe receives the Signature as its last child, after infCanc; the returned element is
      ' that same node of xmlPai, later copied into the receipt.
      Dim xmlFilhoAssinado As XmlElement = assinado.AssinarNota(xmlPai.GetElementsByTagName("cancNFe").Item(0), xmlPai.GetElementsByTagName("infCanc").Item(0))

      '* Verificamos qual o  endereço que será usado para cancelar a nota
      Dim enderecoWebService As String = Core.Servidores.RetornarEnderecoServidor(siglaUf, _TipoAmbiente, Consulta.Cancelamento, , isNFCe)

      '* Criamos o objeto que fará a chamada  do webservice de cancelamento
      Dim cancelamentoWS As New Galnerel.NFe.cancelamento.br.gov.fazenda.sefaz.www.NfeCancelamento2(enderecoWebService)

      '* Configuramos o cabeçalho da nota
      cancelamentoWS.nfeCabecMsgValue = New Galnerel.NFe.cancelamento.br.gov.fazenda.sefaz.www.nfeCabecMsg
      ' cUF takes the underlying integer of the SiglaUf member as is.
      cancelamentoWS.nfeCabecMsgValue.cUF = CInt(siglaUf)
      '* Definimos a versão do leiaute
      cancelamentoWS.nfeCabecMsgValue.versaoDados = "2.00"

      '* Adiciona o certificado ao objeto de chamada do cancelamento
      cancelamentoWS.ClientCertificates.Add(_Certificado)
      Dim retorno As XmlNode = cancelamentoWS.nfeCancelamentoNF2(xmlFilhoAssinado)

      '* lemos o xml de retorno e carregamos no objeto RetornoCancelamentoNFe
      Dim xmlRet As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(RetornoCancelamentoNFe))

      ' The response is deserialized before the receipt is written, so a response not matching
      ' RetornoCancelamentoNFe throws and leaves no file.
      Dim retornoCancelamento As RetornoCancelamentoNFe = DirectCast(xmlRet.Deserialize(New XmlNodeReader(retorno)), RetornoCancelamentoNFe)

      '* Salvamos o recibo de cancelamento
      Dim xmlProcDoc As New XmlDocument
      ' The receipt procCancNFe holds the signed request followed by the raw response; it is saved
      ' for any response that deserializes, whatever its status.
      xmlProcDoc.AppendChild(xmlProcDoc.CreateXmlDeclaration("1.0", "UTF-8", ""))


      '* Cria o nó procCancNFe
      Dim xmlProc As XmlNode = xmlProcDoc.CreateNode("element", "procCancNFe", "http://www.portalfiscal.inf.br/nfe")

      '* cria o nó do cancelamento
      xmlProc.AppendChild(xmlProcDoc.ImportNode(xmlPai.GetElementsByTagName("cancNFe")(0), True))

      '* Cria o nó de retorno
      xmlProc.AppendChild(xmlProcDoc.ImportNode(retorno, True))

      xmlProcDoc.AppendChild(xmlProc)
      xmlProcDoc.Save(caminhoSalvarRecibo)
      Return retornoCancelamento
    End Function

    ''' <summary>
    ''' Gera o arquivo XML de um evento de cancelamento e assina
    ''' </summary>
    ''' <param name="idLote">ID do lote (numeros)</param>
    ''' <param name="cancelamento">Objeto contendo o cancelamento pronto para ser gravado no XML</param>
    ''' <param name="caminhoSalvar">Caminho onde o arquivo XML será salvo</param>
    ''' <remarks></remarks>
    Public Sub GerarCancelamentoEAssinar(ByVal idLote As Long, ByVal cancelamento As CancelamentoPorEvento.TEvento, ByVal caminhoSalvar As String)
      ' Wraps one event in envEvento, signs infEvento inside evento, and writes the result for
      ' EnviarCancelamentoEvento to load.
      VerificaCertificado()
      If System.IO.File.Exists(caminhoSalvar) Then System.IO.File.Delete(caminhoSalvar)

      '* instancia o seralizador e o stream de memoria
      Dim xmlEnvEvento As New XmlSerializer(GetType(CancelamentoPorEvento.TEnvEvento))
      Dim envia As New CancelamentoPorEvento.TEnvEvento
      ' One-element array: signing below takes only the first evento and infEvento in the
      ' document.
      Dim cancelar(0) As CancelamentoPorEvento.TEvento
      cancelar(0) = cancelamento

      '* Popula as informações do envio do cancelamento
      envia.idLote = idLote
      envia.versao = "1.00"
      envia.evento = cancelar
      Dim memoria As New MemoryStream

      ' * ADICIONAMOS OS NAMESPACES NO XML, RESOLVENDO A QUESTÃO DO ns1
      Dim xmlNameSpace As New XmlSerializerNamespaces
      xmlNameSpace.Add("", "http://www.portalfiscal.inf.br/nfe")

      '* Serializamos o arquivo
      xmlEnvEvento.Serialize(memoria, envia, xmlNameSpace)

      '* retornamos a memoria para o inicio para carregar o arquivo
      memoria.Position = 0

      '* MONTAMOS O XML PAI
      Dim xmlPai As New XmlDocument()
      xmlPai.Load(memoria)

      '* verificamos se possue a declaração do xml e, caso exista, definimos a codificação UTF-8
      If xmlPai.FirstChild.NodeType = XmlNodeType.XmlDeclaration Then
        ' Only the declaration text changes here; the bytes are written by the UTF-8 writer below.
        CType(xmlPai.FirstChild, XmlDeclaration).Encoding = "UTF-8"
      End If

      '* cria a assintura digital
      Dim assinado As New Assinatura(_Certificado)
      ' Signing must follow every change to the document; any later edit inside infEvento breaks
      ' the digest.
      assinado.AssinarNota(xmlPai.GetElementsByTagName("evento").Item(0), xmlPai.GetElementsByTagName("infEvento").Item(0))

      ' * como o o XmlTextWriter (xmlTextWriter1) não tem suporte para codificação
      ' * UTF-8 necessário para comunicação com a SeFAZ estamos usando uma classe
      ' * derivada.
      Using xmlTextWriter1 As New FullEndingXmlTextWritter(caminhoSalvar, Encoding.UTF8)
        ' Written only after signing succeeds; an earlier failure leaves caminhoSalvar deleted.
        xmlPai.Save(xmlTextWriter1)
        ' * fecha o objeto para liberar o arquivo
        xmlTextWriter1.Close()
      End Using
    End Sub

    ''' <summary>
    ''' Envia uma solicitação de Cancelamente de NFe
    ''' </summary>
    ''' <param name="uf">Codigo da UF que será enviado o evento</param>
    ''' <param name="caminhoNota">Caminho do arquivo do evento de cancelamento assinado que será enviado</param>
    ''' <param name="caminhoParaSalvar">Caminho para onde o arquivo será salvo em caso de sucesso</param>
    ''' <param name="isNFCe">Requisita o serviço de cancelamento para o modelo de nota fiscal eletrônica NFCe (Modelo 65)</param>
    ''' <remarks></remarks>
    Public Function EnviarCancelamentoEvento(ByVal uf As Core.SiglaUf, ByVal caminhoNota As String, ByVal caminhoParaSalvar As String, Optional isNFCe As Boolean = False) As CancelamentoPorEvento.TRetEnvEvento
      ' Expects caminhoNota to hold a signed envEvento such as GerarCancelamentoEAssinar writes;
      ' it is sent without re-signing.
      VerificaCertificado()
      '* O codigo abaixo mantém a validação padrão do certificado do servidor
      System.Net.ServicePointManager.ServerCertificateValidationCallback = _
      Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None
      ' For GO and SP the process-wide protocol becomes TLS 1.2 only and is not restored, so later
      ' connections to any host also use only TLS 1.2.
      If uf = SiglaUf.GO Or uf = SiglaUf.SP Then
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
      End If
      If File.Exists(caminhoParaSalvar) Then File.Delete(caminhoParaSalvar)

      '* Declarações para o Recepção Evento do servidor
      Dim enderecoRecepcaoEvento As String = Core.Servidores.RetornarEnderecoServidor(uf, _TipoAmbiente, Consulta.Evento, , isNFCe)
      Dim recepcaoEvento As New br.gov.rs.sefazrs.nfe.NFeRecepcaoEvento4(enderecoRecepcaoEvento)
      recepcaoEvento.ClientCertificates.Add(_Certificado)

      '* Carregamos o xml assinado para enviar
      Dim xmlDocEvento As New XmlDocument
      xmlDocEvento.Load(caminhoNota)

      '* Enviamos o cancelamento
      recepcaoEvento.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
      ' The event service is called over SOAP 1.2; this must be set before nfeRecepcaoEvento runs.
      Dim retorno As XmlNode = recepcaoEvento.nfeRecepcaoEvento(xmlDocEvento)

      '* Deserializamos o retorno para xml
      Dim xmlDeserializador As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(CancelamentoPorEvento.TRetEnvEvento))
      ' Deserialized before the receipt is saved, so a response not matching TRetEnvEvento throws
      ' and no receipt file is written.
      Dim retornoEvento As CancelamentoPorEvento.TRetEnvEvento = DirectCast(xmlDeserializador.Deserialize(New XmlNodeReader(retorno)), CancelamentoPorEvento.TRetEnvEvento)

      '* agrupa e salva o cancelamento 
      Dim xmlProcEventoDoc As New XmlDocument
      ' procEventoNFe holds the sent evento and the response's seventh child node, or the whole
      ' response when ChildNodes(6) yields Nothing for fewer than seven children.
      xmlProcEventoDoc.AppendChild(xmlProcEventoDoc.CreateXmlDeclaration("1.0", "UTF-8", ""))


      '* Cria o nó procEventoNFe
      Dim xmlProcEvento As XmlNode = xmlProcEventoDoc.CreateNode("element", "procEventoNFe", "http://www.portalfiscal.inf.br/nfe")

      '* cria o nó do evento
      xmlProcEvento.AppendChild(xmlProcEventoDoc.ImportNode(xmlDocEvento.GetElementsByTagName("evento")(0), True))

      '* Cria o nó de retorno
      xmlProcEvento.AppendChild(xmlProcEventoDoc.ImportNode(If(retorno.ChildNodes(6) Is Nothing, retorno, retorno.ChildNodes(6)), True))

      xmlProcEventoDoc.AppendChild(xmlProcEvento)
      ' Saved for any response that deserializes, whatever status it carries.
      xmlProcEventoDoc.Save(caminhoParaSalvar)
      Return retornoEvento

    End Function

  End Class
End Namespace
