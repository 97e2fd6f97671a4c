' Collects the taxes of one invoice item for XmlSerializer. ICMS, II, IPI and ISSQN entries share
' one list that is written as repeated elements named after each entry's type, while PIS, PISST,
' COFINS, COFINSST, ICMSUFDest and ICMSPart each hold a single object. The builder methods either
' append to that list or replace the single PIS or COFINS object, and most take the owning
' DetalhesProdutosNFe only to return it, so a caller can go from an item to its taxes and back in
' one chain.
Imports System.Xml.Serialization
<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe")> _
Public Class ImpostoItemNFe

    ''' <summary>
    ''' Held as text and written as given; no method here fills it.
    ''' </summary>
    Private _vTotTrib As String

    ''' <summary>
    ''' Backing list for Items; it stays Nothing until the first ICMS, IPI, II or ISSQN entry is
    ''' added, so Items returns Nothing rather than an empty array when there are none.
    ''' </summary>
    Private _Items As List(Of Object)

    Private _PIS As ImpostoItemPIS

    Private _PISST As ImpostoItemPISST

    Private _COFINS As ImpostoItemCOFINS

    Private _COFINSST As ImpostoItemCOFINSST

    Private _ICMSUFDest As ImpostoItemICMSUfDestino

    Private _ICMSPart As ImpostoItemICMSUfPart

    ''' <summary>
    ''' Total Aproximado dos Tributos
    ''' </summary>
    Public Property vTotTrib() As String
        Get
            Return Me._vTotTrib
        End Get
        Set(ByVal value As String)
            Me._vTotTrib = value
        End Set
    End Property

    ''' <summary>
    ''' The serializer picks each element's name from the entry's runtime type, so an entry of any
    ''' type other than the four listed makes serialization fail. Entries are written in the order
    ''' they were added.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ICMS", GetType(ImpostoItemsICMS)), _
     System.Xml.Serialization.XmlElementAttribute("II", GetType(ImpostoItemII)), _
     System.Xml.Serialization.XmlElementAttribute("IPI", GetType(ImpostoItemIPI)), _
     System.Xml.Serialization.XmlElementAttribute("ISSQN", GetType(ImpostoItemISSQN))> _
    Public Property Items() As Object()
        Get
            If _Items Is Nothing Then
                Return Nothing
            Else
                ' Returns a new array on each read, so changing its contents does not change the
                ' stored list; add entries through the builder methods or assign a whole new
                ' array.
                Return _Items.ToArray
            End If
        End Get
        Set(ByVal value As Object())
            ' Replaces the whole list with the given entries; Nothing clears it.
            Me._Items = If(value Is Nothing, Nothing, value.ToList)
        End Set
    End Property

    Public Property PIS() As ImpostoItemPIS
        Get
            Return Me._PIS
        End Get
        Set(ByVal value As ImpostoItemPIS)
            Me._PIS = value
        End Set
    End Property

    Public Property PISST() As ImpostoItemPISST
        Get
            Return Me._PISST
        End Get
        Set(ByVal value As ImpostoItemPISST)
            Me._PISST = value
        End Set
    End Property

    Public Property COFINS() As ImpostoItemCOFINS
        Get
            Return Me._COFINS
        End Get
        Set(ByVal value As ImpostoItemCOFINS)
            Me._COFINS = value
        End Set
    End Property

    Public Property COFINSST() As ImpostoItemCOFINSST
        Get
            Return Me._COFINSST
        End Get
        Set(ByVal value As ImpostoItemCOFINSST)
            Me._COFINSST = value
        End Set
    End Property

    Public Property ICMSUFDest() As ImpostoItemICMSUfDestino
        Get
            Return Me._ICMSUFDest
        End Get
        Set(ByVal value As ImpostoItemICMSUfDestino)
            Me._ICMSUFDest = value
        End Set
    End Property

    Public Property ICMSPart() As ImpostoItemICMSUfPart
        Get
            Return Me._ICMSPart
        End Get
        Set(ByVal value As ImpostoItemICMSUfPart)
            Me._ICMSPart = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other builders, this adds an empty ICMS entry and returns it, so the caller fills
    ''' the ICMS fields on the returned object; each call adds one more entry.
    ''' </summary>
    Public Function ImpostoICMS() As ImpostoItemsICMS
        ' Creates the list on first use; every method that appends repeats this check.
        If _Items Is Nothing Then
            _Items = New List(Of Object)
        End If

        Dim icms As New ImpostoItemsICMS()
        _Items.Add(icms)

        Return icms
    End Function

    ''' <summary>
    ''' Replaces any earlier PIS block, so only the last PIS builder called on an item survives;
    ''' detalhes is not read, only returned.
    ''' </summary>
    Public Function ImpostoPisTributadoAliquota(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoPISPISAliqCST, ByVal baseCalculo As Decimal, ByVal percentual As Decimal, ByVal valor As Decimal) As DetalhesProdutosNFe
        PIS = New ImpostoItemPIS()
        Dim pisAliquota As New ImpostoPISTributadoAliquota(cst, baseCalculo, percentual, valor)
        PIS.Item = pisAliquota
        Return detalhes
    End Function

    Public Function ImpostoPisTributadoQuantidade(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoPISPISQtdeCST, ByVal quantidadeBaseCalculo As Decimal, ByVal valorAliquota As Decimal, ByVal valorPis As Decimal) As DetalhesProdutosNFe
        PIS = New ImpostoItemPIS()
        Dim pisQuantidade As New ImpostoPISTributadoQuantidade(cst, quantidadeBaseCalculo, valorAliquota, valorPis)
        PIS.Item = pisQuantidade
        Return detalhes
    End Function

    Public Function ImpostoPisNaoTributado(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As SituacaoTributariaPisNaoTributado) As DetalhesProdutosNFe
        PIS = New ImpostoItemPIS()
        Dim pisNaoTributado As New ImpostoPISNaoTributado(cst)
        PIS.Item = pisNaoTributado
        Return detalhes
    End Function

    Public Function ImpostoPisTributadoOutrosValor(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoPISPISOutrCST, ByVal valorPis As Decimal, ByVal valorBaseCalculo As Decimal, ByVal percentualAliquota As Decimal) As DetalhesProdutosNFe
        PIS = New ImpostoItemPIS()
        ' The PIS value goes in through the constructor, then PisSobreValor receives the base and
        ' rate; the quantity variant below differs only in calling PisSobreQuantidade.
        Dim pisOutros As New ImpostoPISOutros(cst, valorPis)
        pisOutros.PisSobreValor(valorBaseCalculo, percentualAliquota)
        PIS.Item = pisOutros
        Return detalhes
    End Function

    Public Function ImpostoPisTributadoOutrosQuantidade(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoPISPISOutrCST, ByVal valorPis As Decimal, ByVal quantidadeVendida As Decimal, ByVal aliquotaEmReais As Decimal) As DetalhesProdutosNFe
        PIS = New ImpostoItemPIS()
        Dim pisOutros As New ImpostoPISOutros(cst, valorPis)
        pisOutros.PisSobreQuantidade(quantidadeVendida, aliquotaEmReais)
        PIS.Item = pisOutros
        Return detalhes
    End Function

    Public Function ImpostoPisST() As DetalhesProdutosNFe
        Throw New NotImplementedException("Imposto Pis ST não foi ainda implementado")
    End Function

    ''' <summary>
    ''' Same pattern as PIS: each COFINS builder makes one variant and replaces the COFINS block, so
    ''' the last one called wins.
    ''' </summary>
    Public Function ImpostoCofinsTributadoAliquota(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As CstImpostoCofinsAliquota, ByVal baseCalculo As Decimal, ByVal percentualAliquota As Decimal, ByVal valorTributo As Decimal) As DetalhesProdutosNFe
        COFINS = New ImpostoItemCOFINS()
        Dim cofinsAliquota As New ImpostoCofinsTributadoAliquota(cst, baseCalculo, percentualAliquota, valorTributo)
        COFINS.Item = cofinsAliquota
        Return detalhes
    End Function

    ''' <summary>
    ''' Takes no CST argument, so this variant is built from quantity, unit rate and value alone.
    ''' </summary>
    Public Function ImpostoCofinsTributadoQuantidade(ByVal detalhes As DetalhesProdutosNFe, ByVal quantidadeBaseCalculo As Decimal, ByVal valorAliquota As Decimal, ByVal valorCofins As Decimal) As DetalhesProdutosNFe
        COFINS = New ImpostoItemCOFINS()
        Dim cofinsQuantidade As New ImpostoCofinsTributadoQuantidade(quantidadeBaseCalculo, valorAliquota, valorCofins)
        COFINS.Item = cofinsQuantidade
        Return detalhes
    End Function

    Public Function ImpostoCofinsNaoTributao(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoCOFINSCOFINSNTCST) As DetalhesProdutosNFe
        COFINS = New ImpostoItemCOFINS()
        Dim cofinsNaoTributado As New ImpostoCofinsNaoTributado(cst)
        COFINS.Item = cofinsNaoTributado
        Return detalhes
    End Function

    Public Function ImpostoCofinsTributadoOutrosValor(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoCOFINSCOFINSOutrCST, ByVal valorCofins As Decimal, ByVal valorBaseCalculo As Decimal, ByVal percentualAliquota As Decimal) As DetalhesProdutosNFe
        COFINS = New ImpostoItemCOFINS()
        Dim cofinsOutros As New ImpostoCofinsOutros(cst, valorCofins)
        ' Sets vBC and pCOFINS as the base and rate pair; the quantity builder below sets qBCProd
        ' and vAliqProd instead.
        cofinsOutros.CofinsSobreValor(valorBaseCalculo, percentualAliquota)
        COFINS.Item = cofinsOutros
        Return detalhes
    End Function

    Public Function ImpostoCofinsTributadoOutrosQuantidade(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoCOFINSCOFINSOutrCST, ByVal valorCofins As Decimal, ByVal quantidadeVendida As Decimal, ByVal aliquotaEmReais As Decimal) As DetalhesProdutosNFe
        COFINS = New ImpostoItemCOFINS()
        Dim cofinsOutros As New ImpostoCofinsOutros(cst, valorCofins)
        cofinsOutros.CofinsSobreQuantidade(quantidadeVendida, aliquotaEmReais)
        COFINS.Item = cofinsOutros
        Return detalhes
    End Function

    Public Function ImpostoCofinsST() As DetalhesProdutosNFe
        Throw New NotImplementedException("Imposto COFINS ST não foi ainda implementado")
    End Function

    Public Function ImpostoIPITributado(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoIPIIPITribCST, ByVal valorBaseCalculo As Decimal, ByVal aliquota As Decimal, ByVal valorIpi As Decimal, ByVal codigoEnquadramento As String) As DetalhesProdutosNFe
        ' The IPI detail is built first and then wrapped together with the enquadramento code into
        ' one ImpostoItemIPI entry for Items.
        Dim ipiTributado As New TNFeInfNFeDetImpostoIPIIPITrib(cst, valorBaseCalculo, aliquota, valorIpi)
        ' VB string equality treats Nothing as equal to "", so both an empty and a Nothing code
        ' are replaced by "999"; a code of only spaces is kept as it is.
        If codigoEnquadramento = "" Then
            codigoEnquadramento = "999"
        End If
        Dim ipi As New ImpostoItemIPI(codigoEnquadramento, ipiTributado)
        If _Items Is Nothing Then
            _Items = New List(Of Object)
        End If
        ' Appends rather than replaces, so calling an IPI builder twice leaves two IPI entries in
        ' Items.
        _Items.Add(ipi)
        Return detalhes
    End Function

    Public Function ImpostoIPINaoTributado(ByVal detalhes As DetalhesProdutosNFe, ByVal cst As TNFeInfNFeDetImpostoIPIIPINTCST, ByVal codigoEnquadramento As String) As DetalhesProdutosNFe
        Dim ipiNaoTributado As New TNFeInfNFeDetImpostoIPIIPINT(cst)
        ' Same defaulting of the code as in the taxed IPI builder above.
        If codigoEnquadramento = "" Then
            codigoEnquadramento = "999"
        End If
        Dim ipi As New ImpostoItemIPI(codigoEnquadramento, ipiNaoTributado)
        If _Items Is Nothing Then
            _Items = New List(Of Object)
        End If
        _Items.Add(ipi)
        Return detalhes
    End Function

    ''' <summary>
    ''' Import tax entry: the four amounts are passed as decimals to ImpostoItemII, and the result
    ''' is appended after any existing entries.
    ''' </summary>
    Public Function ImpostoII(ByVal detalhes As DetalhesProdutosNFe, ByVal baseCalculo As Decimal, ByVal despesasAduaneiras As Decimal, ByVal valorImposto As Decimal, ByVal valorIOF As Decimal) As DetalhesProdutosNFe
        If _Items Is Nothing Then
            _Items = New List(Of Object)
        End If
        Dim impostoImportacao As New ImpostoItemII(baseCalculo, despesasAduaneiras, valorImposto, valorIOF)
        _Items.Add(impostoImportacao)
        Return detalhes
    End Function

    ''' <summary>
    ''' Passes every argument except detalhes straight to the ImpostoItemISSQN constructor, in the
    ''' same order, and appends the result.
    ''' </summary>
    Public Function ImpostoISSQN(ByVal detalhes As DetalhesProdutosNFe, ByVal baseCalculo As Decimal, ByVal aliquota As Decimal, ByVal valorIssqn As Decimal, ByVal codigoMunicipio As Integer, ByVal itemListaServico As ListaServicos, ByVal indicadorIss As TNFeInfNFeDetImpostoISSQNIndISS, ByVal indicadorIncentivo As TNFeInfNFeDetImpostoISSQNIndIncentivo, ByVal valorISSRetido As Decimal, ByVal ValorIssqnDeducao As Decimal, ByVal ValorDescontoCondicionadoItem As Decimal) As DetalhesProdutosNFe
        If _Items Is Nothing Then
            _Items = New List(Of Object)
        End If
        Dim issqn As New ImpostoItemISSQN(baseCalculo, aliquota, valorIssqn, codigoMunicipio, itemListaServico, indicadorIss, indicadorIncentivo, valorISSRetido, ValorIssqnDeducao, ValorDescontoCondicionadoItem)
        _Items.Add(issqn)
        Return detalhes
    End Function

End Class
