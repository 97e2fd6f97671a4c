''' <summary>
''' Represents one item line of the invoice: its product data, its taxes, an optional returned-goods
''' tax block, free text and an item number. The constructor creates empty product and tax objects
''' so the tax builders on imposto can be called at once, and Produto then replaces the product data
''' with values already turned into XML text. Produto returns the same item so further calls can be
''' chained on it.
''' </summary>
<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe")> _
Public Class DetalhesProdutosNFe
    Public Sub New()
        MyBase.New()
        ' Created up front so prod and imposto are never Nothing on a new item; Produto later
        ' swaps prod for a fresh instance.
        Me.prod = New DadosProdutosServicos()
        imposto = New ImpostoItemNFe()
    End Sub

    Private _prod As DadosProdutosServicos

    Private _imposto As ImpostoItemNFe

    Private _impostoDevol As TNFeInfNFeDetImpostoDevol

    Private _infAdProd As String

    Private _nItem As String

    ''' <summary>
    ''' Dados do produto ou serviço da Nota Fiscal
    ''' </summary>
    Public Property prod() As DadosProdutosServicos
        Get
            Return Me._prod
        End Get
        Set(ByVal value As DadosProdutosServicos)
            Me._prod = value
        End Set
    End Property

    ''' <summary>
    ''' Dados referentes ao imposto cadastrado no produto ou serviço
    ''' </summary>
    Public Property imposto() As ImpostoItemNFe
        Get
            Return Me._imposto
        End Get
        Set(ByVal value As ImpostoItemNFe)
            Me._imposto = value
        End Set
    End Property

    ''' <summary>
    ''' Informado quando há devolução de mercadoria (caso de consignação de mercadoria)
    ''' </summary>
    Public Property impostoDevol() As TNFeInfNFeDetImpostoDevol
        Get
            Return Me._impostoDevol
        End Get
        Set(ByVal value As TNFeInfNFeDetImpostoDevol)
            Me._impostoDevol = value
        End Set
    End Property

    ''' <summary>
    ''' Informação adicional sobre o produto ou serviço
    ''' </summary>
    Public Property infAdProd() As String
        Get
            Return Me._infAdProd
        End Get
        Set(value As String)
            Me._infAdProd = value
        End Set
    End Property

    ''' <summary>
    ''' Written as an attribute of the item element, not as a child; it is held as text, so callers
    ''' supply the number already formatted.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property nItem() As String
        Get
            Return Me._nItem
        End Get
        Set(ByVal value As String)
            Me._nItem = value
        End Set
    End Property

    ''' <summary>
    ''' Adiciona um produto para ser vendido no cupom fiscal eletronico
    ''' </summary>
    Public Function Produto(ByVal codigo As String,
                            ByVal codigoEAN As String,
                            ByVal descricao As String,
                            ByVal ncm As String,
                            ByVal cfop As Cfop,
                            ByVal cest As Long,
                            ByVal unidade As String,
                            ByVal quantidade As Decimal,
                            ByVal valorUnitario As Decimal,
                            ByVal codigoEANUnidade As String,
                            ByVal unidadeTributavel As String,
                            ByVal quantidadeTributavel As Decimal,
                            ByVal valorUnitarioTributavel As Decimal,
                            ByVal valorFrete As Decimal,
                            ByVal valorSeguro As Decimal,
                            ByVal valorDesconto As Decimal,
                            ByVal outrasDespesas As Decimal,
                            tipoTotalizador As ProdutoIncluiNoValorTotal,
                            ByVal valorTotalLancamento As Decimal) As DetalhesProdutosNFe
        ' en-US fixes "." as the decimal point and clearing the group separator drops thousands
        ' commas, so N4 turns 1234.5 into "1234.5000" rather than "1,234.5000".
        Dim usaPonto As New System.Globalization.CultureInfo("en-US", False)
        usaPonto.NumberFormat.NumberGroupSeparator = ""
        ' Replaces the whole product block, so fields set earlier, directly or by a previous call,
        ' are lost.
        prod = New DadosProdutosServicos()
        prod.cEAN = codigoEAN
        prod.cEANTrib = codigoEANUnidade
        prod.CFOP = cfop
        prod.cProd = codigo
        prod.indTot = tipoTotalizador
        prod.NCM = ncm
        ' Quantities get four decimals and unit prices ten, e.g. a unit price of 2.5 becomes
        ' "2.5000000000"; vProd is taken from valorTotalLancamento as passed, not computed from
        ' quantity times price.
        prod.qCom = quantidade.ToString("N4", usaPonto)
        prod.qTrib = quantidadeTributavel.ToString("N4", usaPonto)
        prod.uCom = unidade
        prod.uTrib = unidadeTributavel
        prod.vUnCom = valorUnitario.ToString("N10", usaPonto)
        prod.vUnTrib = valorUnitarioTributavel.ToString("N10", usaPonto)
        prod.vProd = valorTotalLancamento.ToString("N2", usaPonto)
        ' D7 pads with leading zeros to seven digits, so 1234 becomes "0001234"; zero or a
        ' negative value leaves CEST Nothing and out of the XML.
        If cest > 0 Then
            prod.CEST = cest.ToString("D7")
        End If
        prod.xProd = descricao

        ' Freight, insurance, discount and other charges are set only when above zero; otherwise
        ' they stay Nothing and are left out rather than written as "0.00".
        If valorFrete > 0 Then
            prod.vFrete = valorFrete.ToString("N2", usaPonto)
        End If

        If valorSeguro > 0 Then
            prod.vSeg = valorSeguro.ToString("N2", usaPonto)
        End If

        If valorDesconto > 0 Then
            prod.vDesc = valorDesconto.ToString("N2", usaPonto)
        End If

        If outrasDespesas > 0 Then
            prod.vOutro = outrasDespesas.ToString("N2", usaPonto)
        End If
        ' Returns this same item so the caller can keep chaining on it.
        Return Me
    End Function

End Class
