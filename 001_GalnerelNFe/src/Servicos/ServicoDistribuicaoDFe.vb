Imports Galnerel.NFe.DistribuicaoDFe
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports Galnerel.NFe.Core

Namespace Servicos

    ''' <summary>
    ''' Realiza consultas para distribuição de NF-e e CT-e.
    ''' </summary>
    Public Class ServicoDistribuicaoDFe

        ''' <summary>
        ''' Default XML namespace written on the root of every NF-e query; CT-e queries use their
        ''' own namespace below.
        ''' </summary>
        Private Const UriNSCTe As String = "http://www.portalfiscal.inf.br/cte"
        Private Const UriNSNFe As String = "http://www.portalfiscal.inf.br/nfe"

        ''' <summary>
        ''' Valor padrão para um NSU nulo ou inválido. Este valor é ignorado quando inicializado um pedido.
        ''' </summary>
        Public Const NsuNulo As SByte = -1

        Private Certificado As X509Certificate2
        Private CpfCnpj As String
        Private Uf As CodigoUfIbge
        Private TipoDFe As DistribuicaoDFe.TipoDocumento

        ''' <summary>
        ''' Ambiente da consulta.
        ''' </summary>
        Public TipoAmbiente As TipoAmbiente = Core.TipoAmbiente.Producao

        ''' <summary>
        ''' Shared so each serializer is built once for the whole process instead of once per query,
        ''' since building an XmlSerializer is costly.
        ''' </summary>
        Private Shared SerializerNFe As New XmlSerializer(GetType(NFeDistribuicaoDFe.distDFeInt))
        Private Shared SerializerCTe As New XmlSerializer(GetType(CTeDistribuicaoDFe.distDFeInt))

        ''' <summary>
        ''' Inicializa uma consulta de distribuição de DF-e.
        ''' </summary>
        ''' <param name="cpfCnpj">CPF/CNPJ da consulta.</param>
        ''' <param name="tipoDFe">Tipo de DF-e da consulta.</param>
        ''' <param name="uf">Código da UF da consulta.</param>
        ''' <param name="certificado">Certificado digital usado na consulta. Deve ser um Certificado A1.</param>
        ''' <exception cref="CertificadoNaoFornecidoException">Lançada quando o parâmetro certificado recebe o valor <value>Nothing</value> (VB) ou <value>null</value> (C#).</exception>
        ''' <exception cref="CertificadoSemChavePrivadaException">Lançada quando o certificado informado não possui chave privada.</exception>
        ''' <exception cref="CertificadoExpiradoException">Lançada quando o certificado informado está vencido.</exception>
        ''' <exception cref="CertificadoNaoVigenteException">Lançada quando o certificado informado ainda não entrou em vigência.</exception>
        ''' <exception cref="ArgumentException">Tipo de documento (tipoDFe) diferente de NF-e e CT-e.</exception>
        Public Sub New(cpfCnpj As String, tipoDFe As DistribuicaoDFe.TipoDocumento, uf As CodigoUfIbge, certificado As X509Certificate2)
            ' The fields are set before the type check. For an unsupported type the
            ' ArgumentException is thrown before the certificate is checked, even when the
            ' certificate is Nothing.
            Me.CpfCnpj = cpfCnpj
            Me.Uf = uf
            Me.Certificado = certificado

            Select Case tipoDFe
                Case DistribuicaoDFe.TipoDocumento.NFe, DistribuicaoDFe.TipoDocumento.CTe
                    Me.TipoDFe = tipoDFe
                    VerificarCertificado()
                Case Else
                    Throw New ArgumentException(String.Format("O tipo de documento (tipoDFe) deve ser NF-e ({0}) ou CT-e ({1}).", CInt(DistribuicaoDFe.TipoDocumento.NFe), CInt(DistribuicaoDFe.TipoDocumento.CTe)))
            End Select
        End Sub

        ''' <summary>
        ''' Verificação do certificado digital informado no construtor.
        ''' </summary>
        ''' <exception cref="CertificadoNaoFornecidoException">Lançada quando o parâmetro certificado recebe o valor <value>Nothing</value> (VB) ou <value>null</value> (C#).</exception>
        ''' <exception cref="CertificadoSemChavePrivadaException">Lançada quando o certificado informado não possui chave privada.</exception>
        ''' <exception cref="CertificadoExpiradoException">Lançada quando o certificado informado está vencido.</exception>
        ''' <exception cref="CertificadoNaoVigenteException">Lançada quando o certificado informado ainda não entrou em vigência.</exception>
        Private Sub VerificarCertificado()
            ' The certificate is tested in this order: present, has a private key, not expired,
            ' already valid. Only the first failing rule is reported.
            If Me.Certificado Is Nothing Then
                Throw New CertificadoNaoFornecidoException
            End If

            If Not Me.Certificado.HasPrivateKey Then
                Throw New CertificadoSemChavePrivadaException
            End If

            ' NotAfter and NotBefore are given in local time, so they are compared against
            ' Date.Now rather than UTC.
            If Me.Certificado.NotAfter < Date.Now Then
                Throw New CertificadoExpiradoException
            End If

            If Me.Certificado.NotBefore > Date.Now Then
                Throw New CertificadoNaoVigenteException
            End If
        End Sub

#Region "Consultas"

        ''' <summary>
        ''' Consulta um NSU na SEFAZ.
        ''' </summary>
        ''' <param name="ultimoNsu">Último NSU consultado.</param>
        ''' <param name="finalizarConsulta">Finaliza o lote de consultas quando for atingido o NSU máximo por cliente ou informado o NSU máximo.</param>
        ''' <returns>Consulta realizada.</returns>
        ''' <exception cref="ArgumentException">O NSU informado é inválido (o NSU deve ser maior ou igual a 0).</exception>
        Public Function ConsultarDFeUltimoNsu(ultimoNsu As Int64, finalizarConsulta As Boolean) As PedidoCollection
            ' Minus one marks an unused argument in ConsultarDFeSefaz, so zero is the lowest value
            ' accepted here.
            If ultimoNsu <= -1 Then
                Throw New ArgumentException("O NSU informado é inválido (o NSU deve ser maior ou igual a 0).")
            End If

            Dim lote As New PedidoCollection(Me.CpfCnpj, Me.Uf)

            ' Without finalizarConsulta the loop runs once and the batch holds a single request.
            Do
                Dim p As Pedido = ConsultarDFeSefaz(ultimoNsu, NsuNulo, Nothing)
                lote.Pedidos.Add(p)

                ' The loop continues only after a successful, completed query that has not reached
                ' the maximum NSU. Any failure ends the batch, and the failed request stays in it
                ' as the last item.
                If finalizarConsulta AndAlso _
                     p.Status = PedidoStatus.Sucesso AndAlso _
                     p.RetornoSefaz.ConsultaEfetuada AndAlso _
                     Not p.RetornoSefaz.MaximoNsuAtingido Then

                    ' Each following request starts from the last NSU returned by the server, not
                    ' from the value passed in.
                    ultimoNsu = p.RetornoSefaz.UltimoNSU
                Else
                    Exit Do
                End If
            Loop

            Return lote
        End Function

        ''' <summary>
        ''' Consulta uma lista de NSUs na SEFAZ.
        ''' </summary>
        ''' <param name="nsus">Lista de NSUs a serem consultados.</param>
        ''' <returns>Consulta realizada.</returns>
        ''' <exception cref="ArgumentException">Nenhum NSU foi informado (a lista está vazia ou não possui itens).</exception>
        ''' <exception cref="ArgumentException">NSU(s) inválido(s).</exception>
        ''' <remarks>Ao consultar mais de um NSU, a lista de resultados pode conter um ou mais documentos ou erros, independente da situação do NSU consultado.</remarks>
        Public Function ConsultarDFeNsus(nsus As List(Of Int64)) As PedidoCollection
            If nsus Is Nothing OrElse nsus.Count = 0 Then
                Throw New ArgumentException("Nenhum NSU foi informado.")
            End If

            ' Negative values are refused because minus one is the "not used" marker in
            ' ConsultarDFeSefaz.
            If nsus.Exists(Function(x) x < 0) Then
                Throw New ArgumentException("Os NSUs devem ser válidos (não negativos).")
            End If

            Dim lote As New PedidoCollection(Me.CpfCnpj, Me.Uf)

            ' One request per NSU, in list order, with duplicates queried again. A failure is kept
            ' in its own Pedido and the remaining NSUs are still queried.
            For x As Integer = 0 To nsus.Count - 1
                Dim p As Pedido = ConsultarDFeSefaz(NsuNulo, nsus(x), Nothing)
                lote.Pedidos.Add(p)
            Next

            Return lote
        End Function

        ''' <summary>
        ''' Consulta chaves de NF-e na SEFAZ.
        ''' </summary>
        ''' <param name="chaves">Lista de chaves de NF-e a serem consultadas.</param>
        ''' <returns>Consulta realizada.</returns>
        ''' <exception cref="ArgumentException">Nenhuma chave foi informada ou as chaves informadas são inválidas.</exception>
        ''' <exception cref="Exception">A consulta é realizada apenas para NF-e.</exception>
        ''' <remarks>Ao consultar mais de uma chave, a lista de resultados pode conter um ou mais documentos ou erros, independente da situação das chaves consultadas.</remarks>
        Public Function ConsultarDFeNFeChaves(ByRef chaves As List(Of String)) As PedidoCollection
            ' The constructor only accepts NF-e or CT-e, so refusing CT-e leaves NF-e as the only
            ' type allowed here.
            If TipoDFe = DistribuicaoDFe.TipoDocumento.CTe Then
                Throw New Exception("A consulta por chaves só é permitida para NF-e.")
            End If

            If chaves Is Nothing OrElse chaves.Count = 0 Then
                Throw New ArgumentException("Nenhuma chave foi informada.")
            End If

            ' A key must be exactly 44 characters, and the two characters at zero-based offset 20
            ' must be "55". Other characters are not checked for digits.
            If chaves.Exists(Function(x) x.Length <> 44 OrElse x.Substring(20, 2) <> "55") Then
                Throw New ArgumentException("As chaves devem ser válidas (44 dígitos, modelo 55).")
            End If

            Dim lote As New PedidoCollection(Me.CpfCnpj, Me.Uf)

            For x As Integer = 0 To chaves.Count - 1
                Dim p As Pedido = ConsultarDFeSefaz(NsuNulo, NsuNulo, chaves(x))
                lote.Pedidos.Add(p)
            Next

            Return lote
        End Function

        ''' <summary>
        ''' Realiza uma consulta única de DF-e na SEFAZ.
        ''' </summary>
        Private Function ConsultarDFeSefaz(ultimoNsu As Int64, nsu As Int64, chave As String) As Pedido
            ' RetornoSefaz stays Nothing unless the reply was read, so callers must check Status
            ' before using it.
            Dim p As New Pedido With {.RetornoSefaz = Nothing}

            With p
                .TipoDocumento = Me.TipoDFe
            End With

            ' The three nested Try blocks map each stage to its own status: creation, sending,
            ' then reading the reply. This function never throws; every failure goes into the
            ' returned Pedido.
            Try
                Dim xmlConsulta As XmlNode

                If Me.TipoDFe = DistribuicaoDFe.TipoDocumento.NFe Then
                    Dim newConsDist As NFeDistribuicaoDFe.distDFeIntDistNSU
                    Dim newConsNSU As NFeDistribuicaoDFe.distDFeIntConsNSU
                    Dim newConsChNFe As NFeDistribuicaoDFe.distDFeIntConsChNFe

                    ' Precedence is ultimoNsu, then nsu, then chave. Callers pass -1 for the
                    ' values they do not use.
                    If ultimoNsu > NsuNulo Then
                        p.TipoConsulta = TipoConsulta.Distribuicao
                        p.Valor = ultimoNsu

                        newConsDist = New NFeDistribuicaoDFe.distDFeIntDistNSU With {
                            .ultNSU = p.Valor
                        }

                        newConsNSU = Nothing
                        newConsChNFe = Nothing

                        xmlConsulta = GerarConsultaDFe(UriNSNFe, SerializerNFe, CriarConsultaNFe(newConsDist, newConsNSU, newConsChNFe))
                    ElseIf nsu > NsuNulo Then
                        p.TipoConsulta = TipoConsulta.Nsu
                        p.Valor = nsu

                        newConsDist = Nothing

                        newConsNSU = New NFeDistribuicaoDFe.distDFeIntConsNSU With {
                            .NSU = p.Valor
                        }

                        newConsChNFe = Nothing

                        xmlConsulta = GerarConsultaDFe(UriNSNFe, SerializerNFe, CriarConsultaNFe(newConsDist, newConsNSU, newConsChNFe))
                    Else
                        p.TipoConsulta = TipoConsulta.Chave
                        p.Valor = chave

                        newConsDist = Nothing
                        newConsNSU = Nothing

                        newConsChNFe = New NFeDistribuicaoDFe.distDFeIntConsChNFe With {
                            .chNFe = chave
                        }

                        xmlConsulta = GerarConsultaDFe(UriNSNFe, SerializerNFe, CriarConsultaNFe(newConsDist, newConsNSU, newConsChNFe))
                    End If
                Else  ' CTe
                    Dim newConsCTe As CTeDistribuicaoDFe.distDFeInt

                    ' CT-e has no key query. ConsultarDFeNFeChaves refuses CT-e, so the Else
                    ' branch below always means a single NSU.
                    If ultimoNsu > NsuNulo Then
                        p.TipoConsulta = TipoConsulta.Distribuicao
                        p.Valor = ultimoNsu

                        newConsCTe = CriarConsultaCTe(p.Valor, p.TipoConsulta)
                    Else
                        p.TipoConsulta = TipoConsulta.Nsu
                        p.Valor = nsu

                        newConsCTe = CriarConsultaCTe(p.Valor, p.TipoConsulta)
                    End If

                    ' consNFe is passed as Nothing so that GerarConsultaDFe serializes the CT-e
                    ' object.
                    xmlConsulta = GerarConsultaDFe(UriNSCTe, SerializerCTe, Nothing, newConsCTe)
                End If

                ' Stored before sending, so the request XML is still available when the send
                ' fails.
                p.XmlEnvio = xmlConsulta.OuterXml

                Try
                    Dim xmlRetorno As XmlNode

                    If TipoDFe = DistribuicaoDFe.TipoDocumento.NFe Then
                        xmlRetorno = EnviarConsultaDFeNFeSefaz(xmlConsulta)
                    Else
                        xmlRetorno = EnviarConsultaDFeCTeSefaz(xmlConsulta)
                    End If

                    ' An empty reply gets its own status, apart from exceptions raised while
                    ' sending or reading.
                    If xmlRetorno Is Nothing Then
                        p.Resultado(PedidoStatus.FalhaInvalida, Nothing, New Exception("A mensagem de retorno xRet é nula."))
                    Else
                        Try
                            LerXmlRetorno(p, xmlRetorno)
                            p.Resultado(PedidoStatus.Sucesso, Nothing, Nothing)
                        Catch ex As Exception
                            p.Resultado(PedidoStatus.FalhaMensagemRetorno, Nothing, ex)
                        End Try
                    End If
                Catch ex As Exception
                    p.Resultado(PedidoStatus.FalhaEnvio, Nothing, ex)
                End Try
            Catch ex As Exception
                p.Resultado(PedidoStatus.FalhaCriacao, Nothing, ex)
            End Try

            Return p
        End Function

        ''' <summary>
        ''' Cria o objeto de consulta distDFeInt para CT-e.
        ''' </summary>
        ''' <param name="nsu">NSU a ser consultado ou último NSU.</param>
        ''' <param name="tipo">Tipo de consulta.</param>
        ''' <returns>Objeto de consulta distDFeInt.</returns>
        Private Function CriarConsultaCTe(nsu As String, tipo As TipoConsulta) As CTeDistribuicaoDFe.distDFeInt
            Try
                ' Distribuicao produces a distNSU/ultNSU query. Any other type produces a
                ' consNSU/NSU query for that single number.
                Return New CTeDistribuicaoDFe.distDFeInt With {
                    .consulta = If(tipo <> TipoConsulta.Distribuicao, CObj(New CTeDistribuicaoDFe.distDFeIntConsNSU With {.NSU = nsu}), CObj(New CTeDistribuicaoDFe.distDFeIntDistNSU With {.ultNSU = nsu})),
                    .cpfCnpj = Me.CpfCnpj,
                    .cUFAutor = Me.Uf,
                    .tpAmb = Me.TipoAmbiente,
                    .versao = CTeDistribuicaoDFe.TVerDistDFe.Versao100,
                    .TipoPessoa = If(Me.CpfCnpj.Length = 14, CTeDistribuicaoDFe.TipoPessoa.CNPJ, CTeDistribuicaoDFe.TipoPessoa.CPF)
                }
            Catch ex As Exception
                Throw New Exception("Não foi possível criar o objeto de consulta.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Cria o objeto de consulta distDFeInt para NF-e.
        ''' </summary>
        ''' <param name="consDist">Consulta de documentos acima do último NSU informado.</param>
        ''' <param name="consNSU">Consulta de um NSU especificado.</param>
        ''' <param name="consChNFe">Consulta de documentos de NF-e por chaves.</param>
        ''' <returns>Objeto de consulta distDFeInt.</returns>
        ''' <exception cref="Exception">Nenhum tipo de consulta foi definido.</exception>
        Private Function CriarConsultaNFe(Optional ByRef consDist As NFeDistribuicaoDFe.distDFeIntDistNSU = Nothing,
                                          Optional ByRef consNSU As NFeDistribuicaoDFe.distDFeIntConsNSU = Nothing,
                                          Optional ByRef consChNFe As NFeDistribuicaoDFe.distDFeIntConsChNFe = Nothing) As NFeDistribuicaoDFe.distDFeInt
            Try
                Dim consulta As Object

                ' When more than one query object is given, the first non-Nothing one in this
                ' order wins.
                If consDist IsNot Nothing Then
                    consulta = consDist
                ElseIf consNSU IsNot Nothing Then
                    consulta = consNSU
                ElseIf consChNFe IsNot Nothing Then
                    consulta = consChNFe
                Else
                    Throw New Exception("Nenhum tipo de consulta foi definido.")
                End If

                ' A CpfCnpj of 14 characters is sent as CNPJ; any other length, including an
                ' 11-character CPF, is sent as CPF. A Nothing CpfCnpj fails here and surfaces as
                ' the wrapped creation error.
                Return New NFeDistribuicaoDFe.distDFeInt With { _
                      .consulta = consulta, _
                      .cpfCnpj = Me.CpfCnpj, _
                      .cUFAutor = Me.Uf, _
                      .tpAmb = Me.TipoAmbiente, _
                      .versao = NFeDistribuicaoDFe.TVerDistDFe.Versao101, _
                      .TipoPessoa = If(Me.CpfCnpj.Length = 14, NFeDistribuicaoDFe.TipoPessoa.CNPJ, NFeDistribuicaoDFe.TipoPessoa.CPF) _
                  }
            Catch ex As Exception
                Throw New Exception("Não foi possível criar o objeto de consulta.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Gera o XML de consulta de DF-e.
        ''' </summary>
        ''' <param name="uriNamespace">Namespace do XML.</param>
        ''' <param name="serializer">Serializador XML de acordo com o DF-e.</param>
        ''' <param name="consNFe">Objeto de consulta da NF-e.</param>
        ''' <param name="consCTe">Objeto de consulta do CT-e.</param>
        ''' <returns><see cref="XmlNode">XmlNode</see> do XML gerado.</returns>
        ''' <exception cref="Exception">Não foi possível gerar a mensagem da consulta.</exception>
        Private Function GerarConsultaDFe(ByRef uriNamespace As String, ByRef serializer As XmlSerializer, Optional ByRef consNFe As NFeDistribuicaoDFe.distDFeInt = Nothing, Optional ByRef consCTe As CTeDistribuicaoDFe.distDFeInt = Nothing) As XmlNode
            Try
                Dim stream As New MemoryStream
                Dim ns As New XmlSerializerNamespaces

                ' The empty prefix makes the namespace the default one. Passing an explicit
                ' namespace set also keeps the serializer from adding its xsi and xsd
                ' declarations.
                ns.Add(String.Empty, uriNamespace)

                ' The NF-e object wins when given; otherwise the CT-e object is serialized.
                serializer.Serialize(stream, If(consNFe Is Nothing, CObj(consCTe), CObj(consNFe)), ns)

                ' The stream must be rewound to the start, or Load would read from the end and
                ' find no content.
                stream.Position = 0

                Dim xml As New XmlDocument

                xml.Load(stream)
                stream = Nothing

                ' Only the root element is returned, so neither the sent body nor XmlEnvio carries
                ' the XML declaration.
                Return xml.DocumentElement
            Catch ex As Exception
                Throw New Exception("Não foi possível gerar a mensagem da consulta.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Envia uma consulta de DF-e para a SEFAZ.
        ''' </summary>
        ''' <param name="xmlConsulta">Consulta de DF-e (distDFeInt) para CT-e.</param>
        ''' <returns>Resposta de retDistDFeInt em <see cref="XmlNode">XmlNode</see>.</returns>
        Private Function EnviarConsultaDFeCTeSefaz(xmlConsulta As XmlNode) As XmlNode
            Try
                Dim ws As New wsCTeDistribuicaoDFe.CTeDistribuicaoDFe With {
                    .SoapVersion = SoapProtocolVersion.Soap12
                }

                If Me.TipoAmbiente = TipoAmbiente.Homologacao Then
                    ws.Url = My.MySettings.Default.CTeDistribuicaoDFeHomologacao
                End If

                ' A new proxy is built on every call. The certificate is offered as the TLS client
                ' certificate for the connection.
                ws.ClientCertificates.Add(Me.Certificado)

                Return ws.cteDistDFeInteresse(xmlConsulta)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Envia uma consulta de DF-e para a SEFAZ.
        ''' </summary>
        ''' <param name="xEnv">Consulta de DF-e (distDFeInt) para NF-e.</param>
        ''' <returns>Resposta de retDistDFeInt em <see cref="XmlNode">XmlNode</see>.</returns>
        Private Function EnviarConsultaDFeNFeSefaz(xEnv As XmlNode) As XmlNode
            Try
                Dim ws As New wsNFeDistribuicaoDFe.NFeDistribuicaoDFe

                ' Only homologation overrides the address; production keeps the proxy's built-in
                ' URL.
                If Me.TipoAmbiente = TipoAmbiente.Homologacao Then
                    ws.Url = My.MySettings.Default.NFeDistribuicaoDFeHomologacao
                End If

                ws.ClientCertificates.Add(Me.Certificado)
                ws.SoapVersion = SoapProtocolVersion.Soap12

                Return ws.nfeDistDFeInteresse(xEnv)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Lê o XML de retorno e preenche o objeto pedido com o conteúdo dele.
        ''' </summary>
        ''' <param name="pedido">Objeto <see cref="Pedido">Pedido</see> da consulta.</param>
        ''' <param name="xRet">Retorno da consulta a ser interpretado.</param>
        ''' <exception cref="ArgumentException">O objeto pedido deve estar inicializado.</exception>
        Private Sub LerXmlRetorno(ByRef pedido As Pedido, xRet As XmlNode)
            If pedido Is Nothing Then
                Throw New ArgumentException("O objeto pedido deve estar inicializado.")
            End If

            Try
                ' Replaces any earlier reply on this Pedido.
                pedido.RetornoSefaz = New RetornoSefaz

                With pedido.RetornoSefaz
                    ' cStat, xMotivo and dhResp are required. A missing element throws, records
                    ' FalhaLeituraXml and returns early, which can leave RetornoSefaz partly
                    ' filled.
                    .Codigo = xRet("cStat").InnerText
                    .Descricao = xRet("xMotivo").InnerText
                    .DataHoraResposta = xRet("dhResp").InnerText
                    .MensgemXml = xRet.OuterXml
                End With
            Catch ex As Exception
                pedido.Resultado(PedidoStatus.FalhaLeituraXml, String.Empty, ex)

                Exit Sub
            End Try

            With pedido.RetornoSefaz
                ' maxNSU and ultNSU are optional. A non-numeric value throws outside the Try above
                ' and reaches the caller, which records FalhaMensagemRetorno.
                If xRet("maxNSU") IsNot Nothing Then .MaximoNSU = CType(xRet("maxNSU").InnerText, Int64)
                If xRet("ultNSU") IsNot Nothing Then .UltimoNSU = CType(xRet("ultNSU").InnerText, Int64)

                If .HaDocumentos Then
                    .Documentos = New List(Of Documento)

                    ' Every child of loteDistDFeInt must carry NSU and schema attributes. Its
                    ' inner XML becomes the document content.
                    For Each item As XmlNode In xRet("loteDistDFeInt").ChildNodes
                        .Documentos.Add(New Documento(CType(item.Attributes("NSU").InnerText, Int64), item.InnerXml, item.Attributes("schema").InnerText))
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Salva um <see cref="XmlDocument">XmlDocument</see> no disco rígido.
        ''' </summary>
        ''' <param name="xmlDoc"><see cref="XmlDocument">XmlDocument</see> a ser salvo.</param>
        ''' <param name="caminho">Caminho do arquivo a ser salvo.</param>
        Public Function SalvarArquivoXml(ByRef xmlDoc As XmlDocument, ByRef caminho As String) As Boolean
            Return Utilidades.Xml.SalvarArquivo(xmlDoc, caminho)
        End Function

    End Class

End Namespace
