Imports System.Xml.Serialization
Imports Galnerel.NFe.Core

Namespace DistribuicaoDFe

    ''' <summary>
    ''' Tipo de DF-e consultado; os valores são os citados na mensagem do construtor de ServicoDistribuicaoDFe.
    ''' </summary>
    Public Enum TipoDocumento
        NFe = 11
        CTe = 21
    End Enum

    Public Enum TipoConsulta
        Distribuicao
        Nsu
        Chave
    End Enum

    Public Enum PedidoStatus
        Pendente
        Sucesso
        FalhaCriacao
        FalhaEnvio
        FalhaInvalida
        FalhaMensagemRetorno
        FalhaLeituraXml
    End Enum

    ''' <summary>
    ''' Uma consulta à SEFAZ: o XML enviado, o retorno lido e a situação.
    ''' </summary>
    Public Class Pedido
        Public TipoDocumento As TipoDocumento
        Public TipoConsulta As TipoConsulta
        Public Valor As String
        Public XmlEnvio As String
        Public Status As PedidoStatus = PedidoStatus.Pendente
        Public Descricao As String
        <XmlIgnore> Public Excecao As Exception
        Public RetornoSefaz As RetornoSefaz

        ''' <summary>
        ''' Registra a situação do pedido. Um sucesso não substitui uma falha já registrada.
        ''' </summary>
        Public Sub Resultado(status As PedidoStatus, descricao As String, ex As Exception)
            If status = PedidoStatus.Sucesso AndAlso Me.Status <> PedidoStatus.Pendente Then Exit Sub

            Me.Status = status
            Me.Excecao = ex
            If Not String.IsNullOrEmpty(descricao) Then
                Me.Descricao = descricao
            ElseIf ex IsNot Nothing Then
                Me.Descricao = ex.Message
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Lote de consultas de um CPF/CNPJ.
    ''' </summary>
    Public Class PedidoCollection
        Public CpfCnpj As String
        Public Uf As CodigoUfIbge
        Public Pedidos As List(Of Pedido)

        Public Sub New()
            Me.Pedidos = New List(Of Pedido)
        End Sub

        Public Sub New(cpfCnpj As String, uf As CodigoUfIbge)
            Me.New()
            Me.CpfCnpj = cpfCnpj
            Me.Uf = uf
        End Sub

        ''' <summary>
        ''' Serializa o lote em XML (UTF-8).
        ''' </summary>
        Public Shared Function Serializar(ByRef c As PedidoCollection) As String
            Return Utilidades.Xml.Serializar(c)
        End Function
    End Class

    ''' <summary>
    ''' Retorno da SEFAZ (retDistDFeInt).
    ''' </summary>
    Public Class RetornoSefaz
        Public Codigo As Integer
        Public Descricao As String
        Public DataHoraResposta As String
        Public MensgemXml As String
        Public UltimoNSU As Int64
        Public MaximoNSU As Int64
        Public Documentos As List(Of Documento)

        ''' <summary>
        ''' 138: documento localizado, o retorno traz o loteDistDFeInt.
        ''' </summary>
        Public ReadOnly Property HaDocumentos As Boolean
            Get
                Return Codigo = 138
            End Get
        End Property

        ''' <summary>
        ''' 137 (nenhum documento localizado) ou 138 (documento localizado).
        ''' </summary>
        Public ReadOnly Property ConsultaEfetuada As Boolean
            Get
                Return Codigo = 137 OrElse Codigo = 138
            End Get
        End Property

        Public ReadOnly Property MaximoNsuAtingido As Boolean
            Get
                Return UltimoNSU >= MaximoNSU
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Documento distribuído: o conteúdo é o texto do docZip (base64 do XML compactado com gzip).
    ''' </summary>
    Public Class Documento
        Public Nsu As Int64
        Public Conteudo As String
        Public Schema As String

        Public Sub New()
        End Sub

        Public Sub New(nsu As Int64, conteudo As String, schema As String)
            Me.Nsu = nsu
            Me.Conteudo = conteudo
            Me.Schema = schema
        End Sub
    End Class

End Namespace
