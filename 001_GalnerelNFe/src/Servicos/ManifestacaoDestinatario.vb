' Builds, signs and sends batches of recipient manifestation events for electronic invoices to the
' event reception web service, then turns the reply into one result per access key. Manifestar
' checks its input and creates one TEvento per key. GerarLoteEventos then serializes and signs the
' batch, EnviarLoteAN sends it with the instance certificate, and, for batch code 128,
' LerLoteEventos pairs each sent event with its reply. The Pedido status passes control from stage
' to stage: each later stage runs only while Status is still below Ok. The serializer and
' namespace map are shared by all instances.
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports Galnerel.NFe.Core
Imports Galnerel.NFe.Utilidades
Imports Galnerel.NFe.ManifestacaoDestinatario
Imports System.Xml
Imports System.IO
Imports System.Web.Services.Protocols

Namespace Servicos
Public Class ManifestacaoDestinatario

    Private Const PrefixoNamespace As String = "nfe"
    Private Const UriNamespace As String = "http://www.portalfiscal.inf.br/nfe"
    ''' <summary>
    ''' Default folder name, replaced by DefinirCaminhoArquivos only when the given path is not
    ''' blank or whitespace.
    ''' </summary>
    Private CaminhoArquivos As String = "Manifestacao"
    Private Certificado As X509Certificate2
    Public TipoAmbiente As Core.TipoAmbiente = Core.TipoAmbiente.Producao
    Private Cnpj As String
    Private Uf As TCodUfIBGE

    ''' <summary>
    ''' Maps the empty prefix to the NF-e namespace, so the serialized batch uses it as the default
    ''' namespace with no prefix.
    ''' </summary>
    Private Shared Namespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces(New XmlQualifiedName() {New XmlQualifiedName(String.Empty, UriNamespace)})
    Private Shared Serializer As XmlSerializer = New XmlSerializer(GetType(TEnvEvento))

    Public Sub DefinirCaminhoArquivos(ByVal caminho As String)
        If (Not String.IsNullOrWhiteSpace(caminho)) Then
            CaminhoArquivos = caminho
        End If
    End Sub

    Public Sub New(ByVal cnpj As String, uf As TCodUfIBGE, ByVal certificado As X509Certificate2)
        Me.Cnpj = cnpj
        Me.Certificado = certificado
        Me.Uf = uf
    End Sub

    ''' <summary>
    ''' Runs its checks in order and throws at the first failure: missing certificate, no private
    ''' key, expired, or not yet valid. The validity window is compared with the local clock.
    ''' </summary>
    Private Sub VerificarCertificado()
        If (Certificado Is Nothing) Then
            Throw New CertificadoNaoFornecidoException()
        End If

        If (Not Certificado.HasPrivateKey) Then
            Throw New CertificadoSemChavePrivadaException()
        End If

        If Date.Compare(Certificado.NotAfter, Date.Now) < 0 Then
            Throw New CertificadoExpiradoException()
        End If

        If Date.Compare(Certificado.NotBefore, Date.Now) > 0 Then
            Throw New CertificadoNaoVigenteException()
        End If
    End Sub

    ''' <summary>
    ''' Accepts 1 to 20 keys and an event code that must be a defined value of
    ''' TEventoInfEventoDetEventoDescEvento. The justification is used only for
    ''' OperacaoNaoRealizada. Failures after these checks are recorded in the returned Pedido
    ''' instead of being thrown.
    ''' </summary>
    Public Function Manifestar(ByVal idLote As Integer, ByVal chaves As List(Of String), ByVal tipoEvento As Integer, ByVal justificativa As String) As Pedido

        If ((chaves Is Nothing) OrElse chaves.Count = 0 OrElse chaves.Count > 20) Then Throw New ArgumentException("É necessário informar uma lista contendo de 1 a 20 chaves.")
        If (Not [Enum].IsDefined(GetType(TEventoInfEventoDetEventoDescEvento), tipoEvento)) Then Throw New ArgumentException(String.Format("O código do evento é inválido. Informar Confirmação ({0}), Ciência ({1}), Desconhecimento ({2}) ou Operação não Realizada ({3}).", CInt(TEventoInfEventoDetEventoDescEvento.ConfirmacaoDaOperacao), CInt(TEventoInfEventoDetEventoDescEvento.CienciaDaOperacao), CInt(TEventoInfEventoDetEventoDescEvento.DesconhecimentoDaOperacao), CInt(TEventoInfEventoDetEventoDescEvento.OperacaoNaoRealizada)))

        Dim retorno = New Pedido()
        Dim eventos = New List(Of TEvento)
        Dim mfe As TEvento
        Dim xmlEnvio As XmlNode = Nothing, xmlLoteRetorno As XmlNode = Nothing

        retorno.Cnpj = Me.Cnpj
        retorno.Uf = Me.Uf

        ' Any error while building or signing is stored as ErroNoProcessamento, and the send stage
        ' then runs only if Status is still below Ok.
        Try
            'Verifica as chaves
            For Each c In chaves
                mfe = New TEvento
                mfe.infEvento = New TEventoInfEvento
                mfe.versao = TEventoVersao.Item100

                With mfe.infEvento
                    .chNFe = c
                    .cOrgao = TCOrgaoIBGE.Item91
                    .detEvento = New TEventoInfEventoDetEvento
                    .detEvento.versao = TEventoVersao.Item100
                    .detEvento.descEvento = tipoEvento
                    If tipoEvento = TEventoInfEventoDetEventoDescEvento.OperacaoNaoRealizada Then
                        .detEvento.xJust = justificativa
                    End If
                    ' The zzz specifier appends the local UTC offset, so the timestamp carries its
                    ' time zone, such as "+hh:mm".
                    .dhEvento = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
                    ' Event Id is "ID" followed by the event code, the key and "01", where the
                    ' trailing 01 matches nSeqEvento 1.
                    .Id = "ID" & tipoEvento & .chNFe & "01"
                    .Item = Me.Cnpj
                    .ItemElementName = ItemChoiceType.CNPJ
                    .nSeqEvento = "1"
                    .tpAmb = Me.TipoAmbiente
                    .tpEvento = tipoEvento
                    .verEvento = TEventoVersao.Item100
                End With

                eventos.Add(mfe)
            Next

            xmlEnvio = GerarLoteEventos(idLote, eventos.ToArray)
            retorno.XmlEnvio = xmlEnvio.OuterXml

        Catch ex As Exception
            retorno.Resultado(PedidoStatus.ErroNoProcessamento, Nothing, ex)
        End Try

        If (retorno.Status < PedidoStatus.Ok) Then
            Try
                xmlLoteRetorno = EnviarLoteAN(xmlEnvio)
                retorno.XmlRetorno = If(xmlLoteRetorno IsNot Nothing, xmlLoteRetorno.OuterXml, Nothing)
                ' A call that returns no node is recorded as SemResposta instead of an error.
                If retorno?.XmlRetorno Is Nothing Then
                    retorno.Resultado(PedidoStatus.SemResposta, Nothing, New Exception("A resposta da solicitação não foi recebida."))
                End If
            Catch ex As Exception
                retorno.Resultado(PedidoStatus.ErroNaTransmissao, Nothing, ex)
            End Try
        End If

        If retorno.Status < PedidoStatus.Ok Then
            Try
                ' Status is set to Ok before cStat and xMotivo are read. If either element is
                ' missing, the resulting exception is caught below and recorded as
                ' ErroNaObtencaoDoResultado.
                retorno.Status = PedidoStatus.Ok
                retorno.StatusProcessamentoLote = xmlLoteRetorno("cStat").InnerText
                retorno.Descricao = xmlLoteRetorno("xMotivo").InnerText

                ' Only batch code 128 leads to per-event parsing. Any other code leaves Status at
                ' Ok with the batch description and no Lote.
                If retorno.StatusProcessamentoLote = 128 Then
                    Try
                        retorno.Lote = LerLoteEventos(xmlEnvio, xmlLoteRetorno)
                        retorno.Resultado(PedidoStatus.Ok, Nothing, Nothing)
                    Catch ex As Exception
                        retorno.Resultado(PedidoStatus.ErroAoConverterResposta, Nothing, ex)
                    End Try
                End If
            Catch ex As Exception
                retorno.Resultado(PedidoStatus.ErroNaObtencaoDoResultado, Nothing, ex)
            End Try
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' Reloads both nodes into separate documents and matches the i-th evento with the i-th
    ''' retEvento by position. It therefore expects the reply to list results in the same order and
    ''' number as the sent events. A missing reply entry makes the field access fail, and the
    ''' exception reaches the caller.
    ''' </summary>
    Public Function LerLoteEventos(ByRef xmlEnv As XmlNode, ByRef xmlRet As XmlNode) As List(Of Manifestacao)
        Dim eventosEnvio As XmlNodeList
        Dim eventosRetorno As XmlNodeList
        Dim eventoEnvio As XmlNode, eventoRetorno As XmlNode
        Dim lote As New List(Of Manifestacao)
        Dim mfe As Manifestacao
        Dim xmlEnvioTmp = New XmlDocument(), xmlRetornoTmp = New XmlDocument()

        Try
            xmlEnvioTmp.LoadXml(xmlEnv.OuterXml)
            xmlRetornoTmp.LoadXml(xmlRet.OuterXml)

            eventosEnvio = xmlEnvioTmp.GetElementsByTagName("evento")
            eventosRetorno = xmlRetornoTmp.GetElementsByTagName("retEvento")

            If Not (eventosEnvio Is Nothing) Then
                For i = 0 To eventosEnvio.Count - 1
                    eventoEnvio = eventosEnvio(i)
                    eventoRetorno = eventosRetorno(i)

                    mfe = New Manifestacao(eventoEnvio("infEvento")("chNFe").InnerText, eventoEnvio("infEvento")("tpEvento").InnerText)
                    mfe.CodigoRetornoSefaz = eventoRetorno("infEvento")("cStat").InnerText
                    mfe.Descricao = eventoRetorno("infEvento")("xMotivo").InnerText
                    mfe.XmlDistribuicao = Nothing

                    ' For accepted events, wraps the signed event and its reply in a procEventoNFe
                    ' document, which is stored as the distribution XML.
                    If mfe.IsEfetuada Then
                        Dim xmlDistribuicao = New XmlDocument()
                        xmlDistribuicao.AppendChild(xmlDistribuicao.CreateXmlDeclaration("1.0", "UTF-8", String.Empty))
                        ' CreateNode with "element" creates procEventoNFe in the NF-e namespace,
                        ' so the imported children keep the same default namespace.
                        xmlDistribuicao.AppendChild(xmlDistribuicao.CreateNode("element", "procEventoNFe", UriNamespace))
                        xmlDistribuicao.DocumentElement.AppendChild(xmlDistribuicao.ImportNode(eventoEnvio, True))
                        xmlDistribuicao.DocumentElement.AppendChild(xmlDistribuicao.ImportNode(eventoRetorno, True))
                        mfe.XmlDistribuicao = xmlDistribuicao.OuterXml
                        xmlDistribuicao = Nothing
                    End If

                    lote.Add(mfe)
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return lote
    End Function

    ''' <summary>
    ''' Serializes the batch to memory, reloads it as an XmlDocument, then signs each evento over
    ''' its infEvento. GetElementsByTagName returns nodes in document order, so index i of both
    ''' lists refers to the same event.
    ''' </summary>
    Private Function GerarLoteEventos(idLote As Long, ByRef eventos As TEvento()) As XmlNode

        Dim lote = New TEnvEvento
        Dim ms = New MemoryStream()

        lote.idLote = idLote
        lote.versao = TEventoVersao.Item100
        lote.evento = eventos

        Serializer.Serialize(ms, lote, Namespaces)
        ' The stream is rewound so doc.Load reads the serialized batch from its start.
        ms.Position = 0

        Dim doc = New XmlDocument()
        doc.Load(ms)

        Dim assinador = New Assinatura(Certificado)

        Dim nodeEventos = doc.GetElementsByTagName("evento")
        Dim nodeInfEventos = doc.GetElementsByTagName("infEvento")

        For i = 0 To nodeEventos.Count - 1
            assinador.AssinarNota(nodeEventos(i), nodeInfEventos(i))
        Next

        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' Attaches the certificate as the client certificate for the HTTPS call and uses SOAP 1.2.
    ''' Homologacao selects the test URL from settings, and every other environment value selects
    ''' production.
    ''' </summary>
    Private Function EnviarLoteAN(ByRef xmlEnvio As XmlNode) As XmlNode
        Dim ws = New NFeRecepcaoEvento4.NFeRecepcaoEvento4
        ws.ClientCertificates.Add(Me.Certificado)
        ws.SoapVersion = SoapProtocolVersion.Soap12
        If Me.TipoAmbiente = Core.TipoAmbiente.Homologacao Then
            ws.Url = My.MySettings.Default.NFeRecepcaoEventoHomologacao
        Else
            ws.Url = My.MySettings.Default.NFeRecepcaoEventoProducao
        End If

        Return ws.nfeRecepcaoEventoNF(xmlEnvio)
    End Function

    ''' <summary>
    ''' Delegates the write to Utilidades.Xml.SalvarArquivo and returns its result unchanged.
    ''' </summary>
    Public Function SalvarArquivoXml(ByRef xmlDoc As XmlDocument, ByRef caminho As String) As Boolean
        Return Utilidades.Xml.SalvarArquivo(xmlDoc, caminho)
    End Function

End Class
End Namespace
