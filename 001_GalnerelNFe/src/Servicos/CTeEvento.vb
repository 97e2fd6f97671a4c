' Builds, signs and sends a CT-e service-disagreement event, then packages the outcome as XML.
' EfetuarEventoPrestacaoServicoDesacordo drives the flow. GerarEvento fills the header from the
' access key, and the detail block is spliced into the serialized event. AssinarXmlEnvio then
' signs over infEvento, and EnviarEvento posts the event to the endpoint that ObterUrlWs picks
' from the key's first two digits. On an accepted result code, GerarXmlRetorno pairs the sent
' event with the response, which can also be saved to disk.
Imports Galnerel.NFe.CTe
Imports Galnerel.NFe.Core
Imports Galnerel.NFe.Utilidades
Imports Galnerel.NFe.CTeRecepcaoEvento
Imports System.IO
Imports System.Net
Imports System.Xml

Namespace Servicos

Public Class CTeEvento

#Region "Propriedades"

    Private Const uriCTe As String = "http://www.portalfiscal.inf.br/cte"
    Private Const verEvento As String = "3.00"
    Private Const tpEventoPrestacaoServicoDesacordo As String = "610110"
    Private Const xmlExt As String = ".xml"

    Private Shared namespaces As New List(Of String)(New String() {uriCTe})
    ''' <summary>
    ''' Result codes counted as an accepted event. Both the send flow and IsHomologado compare cStat
    ''' against this list by exact string match.
    ''' </summary>
    Private Shared resultadosEventoHomologado As String() = New String() {"134", "135", "136"}

#End Region

#Region "Construtores"

    Private uf As SiglaUf
    Private cpfCnpj As String
    Private certificado As System.Security.Cryptography.X509Certificates.X509Certificate

    Public Sub New(uf As SiglaUF, cpfCnpj As String, certificado As System.Security.Cryptography.X509Certificates.X509Certificate)
        Me.uf = uf
        Me.cpfCnpj = cpfCnpj
        Me.certificado = certificado
    End Sub

#End Region


    ''' <summary>
    ''' A Static array keeps the states that share one endpoint across calls. Any other defined
    ''' SiglaUf value without its own branch falls to the common endpoint, and an undefined value
    ''' yields an empty string.
    ''' </summary>
    Public Function ObterUrlWs(ByRef cUf As Core.SiglaUf) As String

        'São Paulo
        Static ufs As SiglaUf() = New SiglaUf() {SiglaUf.AP, SiglaUf.PE, SiglaUf.SP, SiglaUf.RR}

        If ufs.Contains(cUf) Then
            ' SecurityProtocol is process-wide, so switching to TLS 1.2 here also affects every
            ' later connection the process opens.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Return "https://nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"
        ElseIf cUf = SiglaUf.MT Then
            Return "https://cte.sefaz.mt.gov.br/ctews2/services/CteRecepcaoEvento?wsdl"
        ElseIf cUf = SiglaUf.MS Then
            Return "https://producao.cte.ms.gov.br/ws/CteRecepcaoEvento"
        ElseIf cUf = SiglaUf.MG Then
            Return "https://cte.fazenda.mg.gov.br/cte/services/RecepcaoEvento"
        ElseIf cUf = SiglaUf.PR Then
            Return "https://cte.fazenda.pr.gov.br/cte/CteRecepcaoEvento?wsdl"
        ElseIf [Enum].IsDefined(GetType(SiglaUf), cUf) Then
            Return "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
        End If

        Return String.Empty

    End Function


    Public Function EfetuarEventoPrestacaoServicoDesacordo(chave As String, obs As String, caminho As String) As XmlDocument

        Dim evDetalhe As New XmlDocument()
        Dim evDesacordo As New evPrestDesacordo

        Try

            ' Escape turns markup characters in obs into entities, so free text cannot break the
            ' detail element.
            evDetalhe.LoadXml("<evPrestDesacordo>
						<descEvento>Prestacao do Servico em Desacordo</descEvento>
						<indDesacordoOper>1</indDesacordoOper>
						<xObs>" & System.Security.SecurityElement.Escape(obs) & "</xObs>
					</evPrestDesacordo>")

            'Gera o evento com detalhe
            Dim eventoEnvio As TEvento = GerarEvento(chave, 1, tpEventoPrestacaoServicoDesacordo)
            Dim xEventoDoc As XmlDocument = Utilidades.Xml.Serializar(eventoEnvio, namespaces)
            Dim xEventoEnvio As XmlNode = xEventoDoc.DocumentElement
            ' The document's InnerXml is the whole evPrestDesacordo element, which replaces the
            ' serialized detEvento content. This must happen before signing, because the signature
            ' covers infEvento.
            xEventoEnvio("infEvento")("detEvento").InnerXml = evDetalhe.InnerXml

            'Assinar XML do evento
            xEventoEnvio = AssinarXmlEnvio(xEventoEnvio)

            'Envia o evento ao site oficial 
            Dim xEventNode As XmlNode = EnviarEvento(xEventoEnvio, chave.Substring(0, 2))

            ' The null-conditional chain leaves xStatus Nothing when the response lacks infEvento
            ' or cStat, which routes it to the rejection branch.
            Dim xStatus = xEventNode("infEvento")?("cStat")?.InnerText

            If Not xStatus Is Nothing AndAlso resultadosEventoHomologado.Contains(xStatus) Then
                ' Gera Documento final
                Dim xEventDoc As XmlDocument = GerarXmlRetorno(xEventoEnvio, xEventNode)

                ' Only accepted events are written, and only when a path is given.
                If Not String.IsNullOrEmpty(caminho) Then
                    caminho = VerificarExtensaoCaminho(caminho)
                    Utilidades.Xml.SalvarArquivo(xEventDoc, caminho)
                End If

                Return xEventDoc
            Else
                ' A rejection returns just the service response, copied into a fresh document
                ' because the node belongs to another document.
                Dim xD = New XmlDocument()
                xD.AppendChild(xD.ImportNode(xEventNode, True))
                Return xD
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region " INICIO - Gerar Evento "

    ''' <summary>
    ''' A missing extension is appended, as "evento" to "evento.xml"; the comparison is
    ''' case-sensitive, so ".XML" is also replaced, and only the file name's own extension.
    ''' </summary>
    Private Function VerificarExtensaoCaminho(ByRef caminho As String) As String
        Dim extensao As String = Path.GetExtension(caminho)
        If String.IsNullOrEmpty(extensao) Then
            Return caminho & xmlExt
        ElseIf extensao <> xmlExt Then
            Return Path.ChangeExtension(caminho, xmlExt)
        End If

        Return caminho
    End Function


    ''' <summary>
    ''' cOrgao comes from the key's first two digits, the CNPJ field takes the constructor's value,
    ''' and tpAmb is fixed to production. For example, tpEvento T with nSeq 1 gives the Id "ID"
    ''' &amp; T &amp; key &amp; "01".
    ''' </summary>
    Public Function GerarEvento(chave As String, nSeq As Byte, tpEvento As String, Optional any As XmlElement = Nothing) As TEvento

        Dim evento = New TEvento() With {
            .infEvento = New TEventoInfEvento(),
            .versao = verEvento
        }

        With evento.infEvento

            .chCTe = chave
            .CNPJ = cpfCnpj
            .cOrgao = CInt(chave.Substring(0, 2))
            .detEvento = New TEventoInfEventoDetEvento()
            .detEvento.versaoEvento = verEvento
            .dhEvento = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
            .Id = "ID" & tpEvento & .chCTe & nSeq.ToString("00")
            .nSeqEvento = CStr(nSeq)
            .tpAmb = TipoAmbiente.Producao
            .tpEvento = tpEvento

        End With

        Return evento

    End Function

    Public Function AssinarXmlEnvio(ByRef node As XmlNode) As XmlNode
        Dim assinatura As New Assinatura(New System.Security.Cryptography.X509Certificates.X509Certificate2(certificado))
        Return assinatura.AssinarNota(node, node("infEvento"))
    End Function

    ''' <summary>
    ''' uf is the key's two-character prefix. It goes verbatim into the SOAP 1.2 header cUF and,
    ''' converted to an integer, selects the endpoint. The certificate is attached for TLS client
    ''' authentication.
    ''' </summary>
    Public Function EnviarEvento(ByRef xEnv As XmlNode, ByVal uf As String) As XmlNode
        Try

            Dim oServico As CTeRecepcaoEvento.CteRecepcaoEvento = New CteRecepcaoEvento.CteRecepcaoEvento(ObterUrlWs(CInt(uf)))
            oServico.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            oServico.cteCabecMsgValue = New CteRecepcaoEvento.cteCabecMsg()
            oServico.cteCabecMsgValue.cUF = uf
            oServico.cteCabecMsgValue.versaoDados = verEvento
            oServico.ClientCertificates.Add(certificado)

            Return oServico.cteRecepcaoEvento(xEnv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ImportNode with a deep copy is needed because both nodes belong to other documents. A
    ''' Nothing argument is skipped, so the procEventoCTe root may end up with one child or none.
    ''' </summary>
    Public Function GerarXmlRetorno(xEnv As XmlNode, xRet As XmlNode) As XmlDocument

        Dim xEventDoc As XmlDocument = New XmlDocument()

        xEventDoc.LoadXml("<procEventoCTe xmlns='http://www.portalfiscal.inf.br/cte' versao='3.00'></procEventoCTe>")

        If Not xEnv Is Nothing Then
            xEventDoc.DocumentElement.AppendChild(xEventDoc.ImportNode(xEnv, True))
        End If

        If Not xRet Is Nothing Then
            xEventDoc.DocumentElement.AppendChild(xEventDoc.ImportNode(xRet, True))
        End If


        Return xEventDoc

    End Function


    ''' <summary>
    ''' As the default property, it lets an instance be queried as evento(node). It is True only
    ''' when exactly one cStat exists and its value is in the accepted list.
    ''' </summary>
    Default Public ReadOnly Property IsHomologado(xmlElement As XmlNode) As Boolean
        Get
            Return resultadosEventoHomologado.Contains(LerCodigoProtocolo(xmlElement))
        End Get
    End Property

    ''' <summary>
    ''' Takes a document, using its root element, or an element; any other node kind makes the CType
    ''' cast throw. Several cStat descendants, or none, give an empty string.
    ''' </summary>
    Public Function LerCodigoProtocolo(ByRef node As XmlNode) As String

        Dim xmlElmento As XmlElement
        If node.GetType() Is GetType(XmlDocument) Then
            xmlElmento = TryCast(node, XmlDocument).DocumentElement
        Else
            xmlElmento = CType(node, XmlElement)
        End If

        Dim nL As XmlNodeList = xmlElmento.GetElementsByTagName("cStat")

        If nL.Count = 1 Then
            Return nL(0).InnerText
        End If

        Return String.Empty

    End Function
#End Region


End Class
End Namespace
