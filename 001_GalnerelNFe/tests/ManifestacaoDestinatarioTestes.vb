Imports System.Security.Cryptography.Xml
Imports Galnerel.NFe.ManifestacaoDestinatario

''' <summary>
''' Shares the single Sefaz fixture with the distribution tests. Tests in one collection run one at
''' a time, so endpoint changes made through Configurar do not overlap.
''' </summary>
<Collection("Sefaz")>
Public Class ManifestacaoDestinatarioTestes

    Private Shared ReadOnly Chaves As New List(Of String) From {"41250111222333000181550010000001231123456780", "35250244555666000199550020000045671345678908"}

    ''' <summary>
    ''' Creating a new service on each call keeps a TipoAmbiente change in one test from reaching
    ''' another.
    ''' </summary>
    Private Shared Function Servico() As Servicos.ManifestacaoDestinatario
        Return New Servicos.ManifestacaoDestinatario(Sefaz.Cnpj, CodigoUfIbge.PR, Sefaz.Certificado)
    End Function

    <Fact>
    Public Sub ManifestarRegistraCadaChaveComEventoAssinado()
        ' 210200 is the ConfirmacaoDaOperacao event code.
        Dim p = Servico().Manifestar(1, Chaves, 210200, Nothing)

        Assert.Equal(PedidoStatus.Ok, p.Status)
        ' The lot gets status 128, while every event gets 135, which IsEfetuada counts as
        ' registered.
        Assert.Equal(128, p.StatusProcessamentoLote)
        ' Lote must keep the order of the keys that were passed in.
        Assert.Equal(Chaves, p.Lote.Select(Function(m) m.ChNFe))
        Assert.All(p.Lote, Sub(m)
                               Assert.Equal(135, m.CodigoRetornoSefaz)
                               Assert.Contains("<procEventoNFe", m.XmlDistribuicao)
                           End Sub)

        Dim envio As New XmlDocument With {.PreserveWhitespace = True}
        envio.LoadXml(p.XmlEnvio)
        ' The Id joins ID, the event code, the first key and the suffix 01.
        Assert.Equal("ID210200" & Chaves(0) & "01", envio.GetElementsByTagName("infEvento")(0).Attributes("Id").Value)
        For Each evento As XmlElement In envio.GetElementsByTagName("evento")
            ' Each event is signed on its own, so it is reloaded alone with whitespace preserved.
            ' The check uses only the certificate's key, without chain validation.
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            doc.LoadXml(evento.OuterXml)
            Dim assinatura As New SignedXml(doc)
            assinatura.LoadXml(CType(doc.GetElementsByTagName("Signature")(0), XmlElement))
            Assert.True(assinatura.CheckSignature(Sefaz.Certificado, True))
        Next

        Dim xml As New XmlDocument
        xml.LoadXml(Pedido.Serializar(p))
        ' Serializing the request keeps one Manifestacao element per key.
        Assert.Equal(2, xml.GetElementsByTagName("Manifestacao").Count)
    End Sub

    <Fact>
    Public Sub ChavesEEventoInvalidosSaoRecusados()
        Assert.Throws(Of ArgumentException)(Function() Servico().Manifestar(1, Nothing, 210210, Nothing))
        Assert.Throws(Of ArgumentException)(Function() Servico().Manifestar(1, New List(Of String), 210210, Nothing))
        ' 21 copies of one key are rejected. The other cases are a null list, an empty list, and
        ' 110110, which is none of the four manifestation codes.
        Assert.Throws(Of ArgumentException)(Function() Servico().Manifestar(1, Enumerable.Repeat(Chaves(0), 21).ToList(), 210210, Nothing))
        Assert.Throws(Of ArgumentException)(Function() Servico().Manifestar(1, Chaves, 110110, Nothing))
    End Sub

    <Fact>
    Public Sub FalhaDeTransmissaoESemResposta()
        Dim manifestacao = Servico()
        ' Homologation reads its own endpoint setting, so the production endpoint used by the
        ' other tests stays untouched.
        manifestacao.TipoAmbiente = TipoAmbiente.Homologacao

        Sefaz.Configurar("NFeRecepcaoEventoHomologacao", "http://127.0.0.1:18089/")
        Assert.Equal(PedidoStatus.ErroNaTransmissao, manifestacao.Manifestar(1, Chaves, 210210, Nothing).Status)

        ' Outro elemento no corpo: o cliente não acha nfeResultMsg e devolve Nothing.
        Using servidor = Sefaz.RespostaFixa(18087, "<outro xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4""/>")
            Sefaz.Configurar("NFeRecepcaoEventoHomologacao", "http://127.0.0.1:18087/")
            Dim p = manifestacao.Manifestar(1, Chaves, 210210, Nothing)
            Assert.Equal(PedidoStatus.SemResposta, p.Status)
            ' XmlEnvio is still set, since the lot is built before the send.
            Assert.NotNull(p.XmlEnvio)
        End Using
    End Sub

End Class
