Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports Galnerel.NFe.Core
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text

Namespace Servicos
  ''' <summary>
  ''' Classe para trabalhar com o envio da Carta de Correção Eletrônica
  ''' </summary>
  ''' <remarks></remarks>
  Public Class CartaCorrecao
    Private _Certificado As X509Certificate2
    ''' <summary>
    ''' Stays Nothing when only the environment is passed; every public method then fails in
    ''' VerificaCertificado.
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
      ' MachineKeySet puts the imported private key in the machine key store; the password is used
      ' only here and is not kept.
      _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
    End Sub

    ''' <summary>
    ''' Verifica se o objeto certificado está disponível
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerificaCertificado()
      ' Called first in each public method, before any file is deleted, so an unusable certificate
      ' leaves existing files untouched.
      If _Certificado Is Nothing Then Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
      If _Certificado.HasPrivateKey = False Then
        Throw New CertificadoInvalidoException
      End If
      If _Certificado.NotAfter < Date.Now Or _Certificado.NotBefore > Date.Now Then
        Throw New CertificadoExpiradoException()
      End If
    End Sub

    ''' <summary>
    ''' Gera o arquivo XML de uma Carta de Correção e assina
    ''' </summary>
    ''' <param name="idLote">ID do lote (numeros)</param>
    ''' <param name="cartaEletronica">Objeto contendo a cartaEletronica pronta para ser gravada no XML</param>
    ''' <param name="caminhoSalvar">Caminho onde o arquivo XML será salvo</param>
    ''' <remarks></remarks>
    Public Sub GerarCartaeAssinar(ByVal idLote As Long, ByVal cartaEletronica As CartaCorrecaoEletronica.TEvento, ByVal caminhoSalvar As String)
      ' Builds envEvento with exactly one evento, signs its infEvento and writes the file
      ' EnviarCartaVersao20 later loads.
      VerificaCertificado()
      If System.IO.File.Exists(caminhoSalvar) Then System.IO.File.Delete(caminhoSalvar)

      '* instancia o seralizador e o stream de memoria
      Dim xmlEnvEvento As New XmlSerializer(GetType(CartaCorrecaoEletronica.TEnvEvento))
      Dim envia As New CartaCorrecaoEletronica.TEnvEvento
      ' One-element array: signing below takes only the first evento and infEvento in the
      ' document.
      Dim carta(0) As CartaCorrecaoEletronica.TEvento
      carta(0) = cartaEletronica

      '* Popula as informações do envio de carta
      envia.idLote = idLote
      envia.versao = "1.00"
      envia.evento = carta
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
        CType(xmlPai.FirstChild, XmlDeclaration).Encoding = "UTF-8"
      End If

      '* cria a assintura digital
      Dim assinado As New Assinatura(_Certificado)
      ' The Signature is appended inside evento after infEvento; nothing in infEvento may change
      ' after this call.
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
    ''' Envia uma Carta de Correção para a sefaz baseada na versão 2.00
    ''' </summary>
    ''' <param name="uf">Codigo da UF que será enviado o evento</param>
    ''' <param name="caminhoCarta">Caminho da a carta que será enviada</param>
    ''' <param name="caminhoParaSalvar">Caminho para onde o arquivo será salvo em caso de sucesso</param>
    ''' <returns>CartaCorrecaoEletronica.TRetEnvEvento</returns>
    Public Function EnviarCartaVersao20(ByVal uf As Core.SiglaUf, ByVal caminhoCarta As String, ByVal caminhoParaSalvar As String) As CartaCorrecaoEletronica.TRetEnvEvento
      ' Expects caminhoCarta to hold a signed envEvento such as GerarCartaeAssinar writes; it is
      ' sent without re-signing.
      VerificaCertificado()
      '* O codigo abaixo mantém a validação padrão do certificado do servidor
      System.Net.ServicePointManager.ServerCertificateValidationCallback = _
      Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None
      ' The callback set above is global to ServicePointManager; the old receipt is deleted before
      ' sending, so any later failure leaves no file.
      If File.Exists(caminhoParaSalvar) Then File.Delete(caminhoParaSalvar)

      '* Declarações para o Recepção Evento do servidor
      Dim enderecoRecepcaoEvento As String = Core.Servidores.RetornarEnderecoServidor(uf, _TipoAmbiente, Consulta.Evento)

      ' No model flag is passed and no TLS protocol is set here, unlike EnviarCancelamentoEvento;
      ' the address uses that parameter's default.
      Dim recepcaoEvento As New br.gov.rs.sefazrs.nfe.NFeRecepcaoEvento4(enderecoRecepcaoEvento)
      recepcaoEvento.ClientCertificates.Add(_Certificado)

      '* Carregamos o xml assinado para enviar
      Dim xmlDocEvento As New XmlDocument
      xmlDocEvento.Load(caminhoCarta)

      '* Enviamos a carta
      recepcaoEvento.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
      Dim retorno As XmlNode = recepcaoEvento.nfeRecepcaoEvento(xmlDocEvento)

      '* Agrupa e salva a CCe
      Dim xmlProcEventoDoc As New XmlDocument
      ' procEventoNFe holds the sent evento and the response's seventh child node, or the whole
      ' response when ChildNodes(6) yields Nothing for fewer than seven children.
      xmlProcEventoDoc.AppendChild(xmlProcEventoDoc.CreateXmlDeclaration("1.0", "UTF-8", ""))


      '* Cria o nó procEvento
      Dim xmlProcEvento As XmlNode = xmlProcEventoDoc.CreateNode("element", "procEventoNFe", "http://www.portalfiscal.inf.br/nfe")

      '* Cria o nó do evento
      xmlProcEvento.AppendChild(xmlProcEventoDoc.ImportNode(xmlDocEvento.GetElementsByTagName("evento")(0), True))

      '* Cria o nó de retorno
      xmlProcEvento.AppendChild(xmlProcEventoDoc.ImportNode(If(retorno.ChildNodes(6) Is Nothing, retorno, retorno.ChildNodes(6)), True))

      xmlProcEventoDoc.AppendChild(xmlProcEvento)
      ' The receipt is saved before the response is deserialized, so it exists even when
      ' deserialization below throws.
      xmlProcEventoDoc.Save(caminhoParaSalvar)

      '* Deserializamos o retorno para xml
      Dim xmlDeserializador As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(CartaCorrecaoEletronica.TRetEnvEvento))
      Return DirectCast(xmlDeserializador.Deserialize(New XmlNodeReader(retorno)), CartaCorrecaoEletronica.TRetEnvEvento)

    End Function
  End Class

End Namespace
