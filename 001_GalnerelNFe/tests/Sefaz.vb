Imports System.Configuration

''' <summary>
''' O stand-in da SEFAZ em processo, com os endereços de produção da biblioteca apontados para ele.
''' </summary>
Public Class Sefaz
    Implements IDisposable

    Public Const Cnpj As String = "12345678000195"
    ''' <summary>CNPJ com 52 documentos: a distribuição precisa de duas consultas (50 por vez).</summary>
    Public Const CnpjMuitos As String = "11111111000191"
    Public Shared ReadOnly Certificado As New X509Certificate2("certificado-teste.pfx", "1234")
    Private ReadOnly Servidor As HttpListener

    Public Sub New()
        Dim pasta = Path.Combine("sefaz", CnpjMuitos, "nfe")
        Directory.CreateDirectory(pasta)
        For nsu = 1 To 52
            File.WriteAllText(Path.Combine(pasta, nsu & ".xml"), "<resNFe versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe""><chNFe>" & nsu & "</chNFe></resNFe>")
        Next
        Servidor = Standins.ServidorSefaz.Iniciar(18082, "sefaz")
        Dim url = "http://127.0.0.1:18082/"
        Configurar("Galnerel_NFe_wsNFeDistribuicaoDFe_NFeDistribuicaoDFe", url)
        Configurar("Galnerel_NFe_wsCTeDistribuicaoDFe_CTeDistribuicaoDFe", url)
        Configurar("NFeRecepcaoEventoProducao", url)
    End Sub

    Public Shared Sub Configurar(nome As String, url As String)
        Dim tipo = GetType(ServicoDistribuicaoDFe).Assembly.GetType("Galnerel.NFe.My.MySettings")
        CType(tipo.GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)(nome) = url
    End Sub

    ''' <summary>
    ''' Um servidor que responde sempre o mesmo corpo SOAP 1.2, para os erros de leitura do retorno.
    ''' </summary>
    Public Shared Function RespostaFixa(porta As Integer, corpo As String) As HttpListener
        Return Standins.Programa.Escutar(porta, "application/soap+xml; charset=utf-8", Function(pedido) "<soap:Envelope xmlns:soap=""http://www.w3.org/2003/05/soap-envelope""><soap:Body>" & corpo & "</soap:Body></soap:Envelope>", Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Servidor.Close()
    End Sub
End Class

<CollectionDefinition("Sefaz")>
Public Class SefazColecao
    Implements ICollectionFixture(Of Sefaz)
End Class
