Imports System.Xml.Serialization
Imports Galnerel.NFe.Core

Namespace ManifestacaoDestinatario

    ''' <summary>
    ''' Lote de eventos (envEvento, leiaute 1.00).
    ''' </summary>
    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/nfe"),
     XmlRoot("envEvento", [Namespace]:="http://www.portalfiscal.inf.br/nfe", IsNullable:=False)>
    Public Class TEnvEvento
        Public idLote As String
        <XmlElement("evento")> Public evento As TEvento()
        <XmlAttribute> Public versao As TEventoVersao
    End Class

    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class TEvento
        Public infEvento As TEventoInfEvento
        <XmlAttribute> Public versao As TEventoVersao
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class TEventoInfEvento
        Public cOrgao As TCOrgaoIBGE
        Public tpAmb As TipoAmbiente
        <XmlElement("CNPJ", GetType(String)), XmlElement("CPF", GetType(String)), XmlChoiceIdentifier("ItemElementName")>
        Public Item As String
        <XmlIgnore> Public ItemElementName As ItemChoiceType
        Public chNFe As String
        Public dhEvento As String
        Public tpEvento As String
        Public nSeqEvento As String
        Public verEvento As TEventoVersao
        Public detEvento As TEventoInfEventoDetEvento
        <XmlAttribute> Public Id As String
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class TEventoInfEventoDetEvento
        Public descEvento As TEventoInfEventoDetEventoDescEvento
        Public xJust As String
        <XmlAttribute> Public versao As TEventoVersao
    End Class

    ''' <summary>
    ''' Eventos de manifestação do destinatário; o texto XML é a descrição do leiaute.
    ''' </summary>
    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Enum TEventoInfEventoDetEventoDescEvento
        <XmlEnum("Confirmacao da Operacao")> ConfirmacaoDaOperacao = 210200
        <XmlEnum("Ciencia da Operacao")> CienciaDaOperacao = 210210
        <XmlEnum("Desconhecimento da Operacao")> DesconhecimentoDaOperacao = 210220
        <XmlEnum("Operacao nao Realizada")> OperacaoNaoRealizada = 210240
    End Enum

    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Enum TEventoVersao
        <XmlEnum("1.00")> Item100
    End Enum

    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Enum TCOrgaoIBGE
        <XmlEnum("91")> Item91
    End Enum

    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/nfe", IncludeInSchema:=False)>
    Public Enum ItemChoiceType
        CNPJ
        CPF
    End Enum

    ''' <summary>
    ''' Situação do pedido: a inicial fica abaixo de Ok e todos os erros acima.
    ''' </summary>
    Public Enum PedidoStatus
        Pendente
        Ok
        ErroNoProcessamento
        SemResposta
        ErroNaTransmissao
        ErroAoConverterResposta
        ErroNaObtencaoDoResultado
    End Enum

    ''' <summary>
    ''' Resultado de uma manifestação por chave.
    ''' </summary>
    Public Class Manifestacao
        Public ChNFe As String
        Public TipoEvento As Integer
        Public CodigoRetornoSefaz As Integer
        Public Descricao As String
        Public XmlDistribuicao As String

        Public Sub New()
        End Sub

        Public Sub New(chNFe As String, tpEvento As Integer)
            Me.ChNFe = chNFe
            Me.TipoEvento = tpEvento
        End Sub

        ''' <summary>
        ''' Evento registrado: 135 (vinculado à NF-e) ou 136 (não vinculado).
        ''' </summary>
        Public ReadOnly Property IsEfetuada As Boolean
            Get
                Return CodigoRetornoSefaz = 135 OrElse CodigoRetornoSefaz = 136
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Pedido de manifestação: o lote enviado, o retorno e o resultado por chave.
    ''' </summary>
    Public Class Pedido
        Public Cnpj As String
        Public Uf As CodigoUfIbge
        Public XmlEnvio As String
        Public XmlRetorno As String
        Public Status As PedidoStatus = PedidoStatus.Pendente
        Public StatusProcessamentoLote As Integer
        Public Descricao As String
        <XmlIgnore> Public Excecao As Exception
        Public Lote As List(Of Manifestacao)

        ''' <summary>
        ''' Registra a situação; a descrição só muda quando uma é informada ou há exceção.
        ''' </summary>
        Public Sub Resultado(status As PedidoStatus, descricao As String, ex As Exception)
            Me.Status = status
            Me.Excecao = ex
            If Not String.IsNullOrEmpty(descricao) Then
                Me.Descricao = descricao
            ElseIf ex IsNot Nothing Then
                Me.Descricao = ex.Message
            End If
        End Sub

        ''' <summary>
        ''' Serializa o pedido em XML (UTF-8).
        ''' </summary>
        Public Shared Function Serializar(ByRef p As Pedido) As String
            Return Utilidades.Xml.Serializar(p)
        End Function
    End Class

End Namespace
