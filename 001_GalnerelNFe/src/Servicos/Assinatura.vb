Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports Galnerel.NFe.Core
Imports Galnerel.NFe.Cancelamento
Imports Galnerel.NFe.Inutilizacao

Namespace Servicos
  ''' <summary>
  ''' Builds an enveloped XML-DSig signature over the element named by its Id attribute and appends
  ''' it to a parent; an element without Id fails before any signing.
  ''' </summary>
  Public Class Assinatura

    Private _Certificado As X509Certificate2

    ''' <summary>
    ''' Construtor da classe. Durante a instanciação já passamos as informações do certificado para a classe
    ''' </summary>
    ''' <param name="certificado">Um certificado já carregado na memoria do computador para ser utilizado na assinatura</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal certificado As X509Certificates.X509Certificate2)
      _Certificado = certificado
    End Sub

    ''' <summary>
    ''' Construtor da classe. Durante a instanciação já passamos as informações do certificado para a classe
    ''' </summary>
    ''' <param name="caminhoCertificado">Caminho para o certificado Digital que será usado na assinatura digital</param>
    ''' <param name="senha">Senha de acesso ao certificado digital</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal caminhoCertificado As String, ByVal senha As String)
      ' MachineKeySet puts the imported private key in the machine key store rather than the user
      ' profile; the password is used only here and is not kept.
      _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
    End Sub

    ''' <summary>
    ''' Verifica se o objeto certificado está disponível
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerificaCertificado()
      If _Certificado Is Nothing Then Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
      If _Certificado.HasPrivateKey = False Then
        Throw New CertificadoInvalidoException
      End If
      If _Certificado.NotAfter < Date.Now Or _Certificado.NotBefore > Date.Now Then
        Throw New CertificadoExpiradoException()
      End If
    End Sub

    ''' <summary>
    ''' Assinar uma nota fiscal eletronica versão 2.0
    ''' </summary>
    ''' <param name="elementoPai">Elemento pai onde será inserida a assinatura digital (Apenas DESCENDENTES)</param>
    ''' <param name="elementoAssinar">Elemento que contém a informação que será assinada</param>
    ''' <returns>XmlElement contendo o elemento pai com a assinatura inserida</returns>
    Public Function AssinarNota(ByVal elementoPai As System.Xml.XmlNode, ByVal elementoAssinar As System.Xml.XmlNode) As XmlElement
      '* OBTEMOS O ID DO NÓ QUE SERA ASSINADO
      Dim uri As String = elementoAssinar.Attributes.GetNamedItem("Id").Value

      '* CRIAMOS UM OBJETO XmlDsig para fazer a assinatura
      Dim signedXML As New System.Security.Cryptography.Xml.SignedXml(CType(elementoAssinar, XmlElement))

      '* Configuramos qual chave privada para assinar
      signedXML.SigningKey = _Certificado.PrivateKey

      '* Criamos uma referencia ao node que será assinado
      Dim reference As New System.Security.Cryptography.Xml.Reference("#" & uri)

      '* Definimos as transforma que serão aplicadas
      reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
      ' C14N comes after the enveloped transform, so the Signature is removed before
      ' canonicalization; the receiver must apply them in the same order to get the same digest.
      reference.AddTransform(New XmlDsigC14NTransform())

      '* Adicionar a refeencia ao elemento assinadoXML
      signedXML.AddReference(reference)

      '* CRIAMOS UM NOVO KEYINFO QUE CONTERÁ NOSSOS CERTIFICADO PUBLICO
      Dim keyInfoData As New System.Security.Cryptography.Xml.KeyInfo

      '* ADICIONAMOS O CERT NO KEY INFO
      keyInfoData.AddClause(New KeyInfoX509Data(_Certificado))

      '* ADICIONAMOS O KEY INFO AO OBJETO ASSINAR XML
      signedXML.KeyInfo = keyInfoData

      '* CALCULAMOS A ASSINATURA
      signedXML.ComputeSignature()

      '* Montamos o elemento para inserir no XML
      Dim xmlDocument As New XmlDocument
      ' The Signature is rebuilt by hand from SignedInfo, SignatureValue and KeyInfo, in the order
      ' XML-DSig requires.
      Dim signNode As XmlElement = xmlDocument.CreateElement("Signature", SignedXml.XmlDsigNamespaceUrl)
      Dim signInfoNode As XmlElement = signedXML.SignedInfo.GetXml
      Dim keyNode As XmlElement = signedXML.KeyInfo.GetXml
      Dim signValueNode As XmlElement = xmlDocument.CreateElement("SignatureValue", signNode.NamespaceURI)
      Dim signBase64 As String = Convert.ToBase64String(signedXML.Signature.SignatureValue)
      Dim textSign As XmlText = xmlDocument.CreateTextNode(signBase64)

      '* Adicionando a assinatura
      signValueNode.AppendChild(textSign)

      '* Criando a estrutura da assinatura
      signNode.AppendChild(xmlDocument.ImportNode(signInfoNode, True))
      signNode.AppendChild(signValueNode)
      signNode.AppendChild(xmlDocument.ImportNode(keyNode, True))

      ' ImportNode is required because signNode belongs to a scratch document; the Signature
      ' becomes the last child of elementoPai, and elementoPai itself is returned, changed in
      ' place.
      elementoPai.AppendChild(elementoPai.OwnerDocument.ImportNode(signNode, True))

      '* Retorna o elemento com a assinatura no formato xmlElement
      Return elementoPai

    End Function

  End Class
End Namespace
