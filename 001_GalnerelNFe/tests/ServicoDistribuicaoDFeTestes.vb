Imports System.IO.Compression
Imports Galnerel.NFe.DistribuicaoDFe

''' <summary>
''' Uses the same Sefaz collection fixture, so its documents and endpoint settings are shared and
''' these tests do not run in parallel.
''' </summary>
<Collection("Sefaz")>
Public Class ServicoDistribuicaoDFeTestes

    ''' <summary>
    ''' The default CNPJ is the fixture's; CnpjMuitos is passed for the 52-document case.
    ''' </summary>
    Private Shared Function Servico(tipo As TipoDocumento, Optional cnpj As String = Sefaz.Cnpj) As ServicoDistribuicaoDFe
        Return New ServicoDistribuicaoDFe(cnpj, tipo, CodigoUfIbge.PR, Sefaz.Certificado)
    End Function

    ''' <summary>
    ''' Undoes the docZip encoding: base64 decode, then gunzip, then read as text with
    ''' StreamReader's default UTF-8.
    ''' </summary>
    Private Shared Function Descompactar(d As Documento) As String
        Using gz As New GZipStream(New MemoryStream(Convert.FromBase64String(d.Conteudo)), CompressionMode.Decompress)
            Return New StreamReader(gz).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub UltimoNsuNFeDevolveOsDocumentosESerializa()
        ' Starts after NSU 0, and with False only one response is expected.
        Dim lote = Servico(TipoDocumento.NFe).ConsultarDFeUltimoNsu(0, False)

        Dim p = Assert.Single(lote.Pedidos)
        Assert.Equal(PedidoStatus.Sucesso, p.Status)
        Assert.Equal(TipoConsulta.Distribuicao, p.TipoConsulta)
        ' The 0 passed in reaches the XML padded to 15 digits.
        Assert.Contains("<ultNSU>000000000000000</ultNSU>", p.XmlEnvio)
        Assert.Equal(138, p.RetornoSefaz.Codigo)
        Assert.Equal({1L, 2L, 3L, 4L}, p.RetornoSefaz.Documentos.Select(Function(d) d.Nsu))
        ' UltimoNSU equals the highest NSU returned, which is 4.
        Assert.Equal(4, p.RetornoSefaz.UltimoNSU)
        Assert.Equal("resNFe_v1.01.xsd", p.RetornoSefaz.Documentos(0).Schema)
        Assert.Contains("<chNFe>41250111222333000181550010000001231123456780</chNFe>", Descompactar(p.RetornoSefaz.Documentos(0)))

        Dim xml As New XmlDocument
        ' Serializing the lot keeps all four Documento elements and each Conteudo text as
        ' received.
        xml.LoadXml(PedidoCollection.Serializar(lote))
        Assert.Equal(4, xml.GetElementsByTagName("Documento").Count)
        Assert.Equal(p.RetornoSefaz.Documentos(3).Conteudo, xml.GetElementsByTagName("Conteudo")(3).InnerText)
    End Sub

    <Fact>
    Public Sub UltimoNsuComFinalizacaoSegueAteONsuMaximo()
        ' With True, the first call from 0 returns NSUs 1 to 50. The second starts at 50 and
        ' returns 51 and 52, and UltimoNSU 52 reaching MaximoNSU leaves exactly two requests.
        Dim lote = Servico(TipoDocumento.NFe, Sefaz.CnpjMuitos).ConsultarDFeUltimoNsu(0, True)

        Assert.Equal(2, lote.Pedidos.Count)
        ' The Valor of the second request is the last NSU of the first response.
        Assert.Equal("50", lote.Pedidos(1).Valor)
        Assert.Equal(50, lote.Pedidos(0).RetornoSefaz.Documentos.Count)
        Assert.Equal({51L, 52L}, lote.Pedidos(1).RetornoSefaz.Documentos.Select(Function(d) d.Nsu))
        Assert.True(lote.Pedidos(1).RetornoSefaz.MaximoNsuAtingido)
    End Sub

    <Fact>
    Public Sub NsusConsultaCadaUmComSeuResultado()
        ' One request is made per NSU: 2 exists and returns code 138, while 9 does not and returns
        ' 137.
        Dim lote = Servico(TipoDocumento.NFe).ConsultarDFeNsus(New List(Of Long) From {2, 9})

        Assert.Equal({138, 137}, lote.Pedidos.Select(Function(p) p.RetornoSefaz.Codigo))
        Dim d = Assert.Single(lote.Pedidos(0).RetornoSefaz.Documentos)
        Assert.Equal(2, d.Nsu)
        ' Taking the substring from the first nfeProc makes this a presence check. If nfeProc were
        ' missing, IndexOf would give -1 and Substring would throw instead.
        Assert.StartsWith("<nfeProc", Descompactar(d).Substring(Descompactar(d).IndexOf("<nfeProc")))
        ' With code 137, Documentos stays Nothing rather than becoming an empty list.
        Assert.Null(lote.Pedidos(1).RetornoSefaz.Documentos)
    End Sub

    <Fact>
    Public Sub ChavesNFeDevolveODocumentoDaChave()
        Dim chaves As New List(Of String) From {"35250244555666000199550020000045671345678908"}
        ' One key gives one request of type Chave, and the fixture returns that key at NSU 4.
        Dim lote = Servico(TipoDocumento.NFe).ConsultarDFeNFeChaves(chaves)

        Dim p = Assert.Single(lote.Pedidos)
        Assert.Equal(TipoConsulta.Chave, p.TipoConsulta)
        Assert.Equal(4, Assert.Single(p.RetornoSefaz.Documentos).Nsu)
    End Sub

    <Fact>
    Public Sub UltimoNsuCTeUsaOServicoDoCTe()
        Dim lote = Servico(TipoDocumento.CTe).ConsultarDFeUltimoNsu(0, False)

        Dim p = Assert.Single(lote.Pedidos)
        ' The CT-e service serializes the request in the cte namespace.
        Assert.Contains("http://www.portalfiscal.inf.br/cte", p.XmlEnvio)
        Assert.Equal({1L, 2L}, p.RetornoSefaz.Documentos.Select(Function(d) d.Nsu))
        Assert.Contains("<chCTe>41250199888777000166570010000000101111122229</chCTe>", Descompactar(p.RetornoSefaz.Documentos(0)))
    End Sub

    <Fact>
    Public Sub ArgumentosInvalidosSaoRecusados()
        Dim nfe = Servico(TipoDocumento.NFe)
        ' A negative starting NSU, an empty NSU list and a list with a negative entry are all
        ' rejected.
        Assert.Throws(Of ArgumentException)(Function() nfe.ConsultarDFeUltimoNsu(-1, False))
        Assert.Throws(Of ArgumentException)(Function() nfe.ConsultarDFeNsus(New List(Of Long)))
        Assert.Throws(Of ArgumentException)(Function() nfe.ConsultarDFeNsus(New List(Of Long) From {1, -2}))
        ' 44 dígitos, mas modelo 57 (CT-e) na posição 20.
        Assert.Throws(Of ArgumentException)(Function() nfe.ConsultarDFeNFeChaves(New List(Of String) From {"41250199888777000166570010000000101111122229"}))
        Assert.Throws(Of ArgumentException)(Function() nfe.ConsultarDFeNFeChaves(New List(Of String) From {"4125"}))
        ' Assert.Throws matches the exact type, so the CT-e service must throw a plain Exception
        ' for key queries, not a subclass.
        Assert.Throws(Of Exception)(Function() Servico(TipoDocumento.CTe).ConsultarDFeNFeChaves(New List(Of String) From {"x"}))
        ' 0 is neither 11 nor 21. Getting an ArgumentException with a Nothing certificate shows
        ' that the document type is checked before the certificate.
        Assert.Throws(Of ArgumentException)(Function() New ServicoDistribuicaoDFe(Sefaz.Cnpj, CType(0, TipoDocumento), CodigoUfIbge.PR, Nothing))
    End Sub

    <Fact>
    Public Sub CertificadoInvalidoERecusado()
        Dim criar = Function(c As X509Certificate2) New ServicoDistribuicaoDFe(Sefaz.Cnpj, TipoDocumento.NFe, CodigoUfIbge.PR, c)
        ' Nothing, a certificate rebuilt from RawData (and so without its private key), an expired
        ' one and one not yet valid each raise their own exception.
        Assert.Throws(Of CertificadoNaoFornecidoException)(Function() criar(Nothing))
        Assert.Throws(Of CertificadoSemChavePrivadaException)(Function() criar(New X509Certificate2(Sefaz.Certificado.RawData)))
        Assert.Throws(Of CertificadoExpiradoException)(Function() criar(New X509Certificate2("certificados/expirado.pfx", "1234")))
        Assert.Throws(Of CertificadoNaoVigenteException)(Function() criar(New X509Certificate2("certificados/futuro.pfx", "1234")))
    End Sub

    <Fact>
    Public Sub FalhasDeEnvioEDeLeituraFicamNoPedido()
        Dim consulta = Servico(TipoDocumento.NFe)
        consulta.TipoAmbiente = TipoAmbiente.Homologacao

        ' The homologation endpoint setting is pointed at a port expected to have no server.
        Sefaz.Configurar("NFeDistribuicaoDFeHomologacao", "http://127.0.0.1:18089/")
        ' A failed send yields a single request even with True, and XmlEnvio is kept.
        Dim p = consulta.ConsultarDFeUltimoNsu(0, True).Pedidos.Single()
        Assert.Equal(PedidoStatus.FalhaEnvio, p.Status)
        Assert.NotNull(p.XmlEnvio)

        ' O CT-e em homologação vai ao endereço de homologação, não ao de produção.
        Dim cte = Servico(TipoDocumento.CTe)
        cte.TipoAmbiente = TipoAmbiente.Homologacao
        Sefaz.Configurar("CTeDistribuicaoDFeHomologacao", "http://127.0.0.1:18089/")
        Assert.Equal(PedidoStatus.FalhaEnvio, cte.ConsultarDFeUltimoNsu(0, False).Pedidos.Single().Status)

        ' Retorno sem cStat: a falha de leitura não é trocada pelo sucesso.
        Using servidor = Sefaz.RespostaFixa(18088, "<nfeDistDFeInteresseResponse xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe""><nfeDistDFeInteresseResult><retDistDFeInt xmlns=""http://www.portalfiscal.inf.br/nfe""><xMotivo>?</xMotivo></retDistDFeInt></nfeDistDFeInteresseResult></nfeDistDFeInteresseResponse>")
            ' The reply lacks cStat, so reading it fails.
            Sefaz.Configurar("NFeDistribuicaoDFeHomologacao", "http://127.0.0.1:18088/")
            p = consulta.ConsultarDFeUltimoNsu(0, True).Pedidos.Single()
        End Using
        ' Pedido.Resultado ignores a later Sucesso once the status has left Pendente, so
        ' FalhaLeituraXml remains.
        Assert.Equal(PedidoStatus.FalhaLeituraXml, p.Status)
    End Sub

End Class
