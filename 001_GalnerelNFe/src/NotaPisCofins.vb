''' <summary>
''' Models the COFINS part of an item's taxes for XmlSerializer. ImpostoItemCOFINS holds one variant
''' object, and its runtime type decides whether it is written as COFINSAliq, COFINSNT, COFINSOutr
''' or COFINSQtde. The constructors that take values turn decimals into en-US text with two decimals
''' and no thousands separator. ImpostoCofinsOutros keeps its base and rate as a pair of parallel
''' arrays, filled after construction by either CofinsSobreValor or CofinsSobreQuantidade.
''' </summary>
<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe")> _
Public Class ImpostoItemCOFINS
    Private itemField As Object

    <System.Xml.Serialization.XmlElementAttribute("COFINSAliq", GetType(ImpostoCofinsTributadoAliquota)), _
     System.Xml.Serialization.XmlElementAttribute("COFINSNT", GetType(ImpostoCofinsNaoTributado)), _
     System.Xml.Serialization.XmlElementAttribute("COFINSOutr", GetType(ImpostoCofinsOutros)), _
     System.Xml.Serialization.XmlElementAttribute("COFINSQtde", GetType(ImpostoCofinsTributadoQuantidade))> _
    Public Property Item() As Object
        Get
            Return Me.itemField
        End Get
        Set(ByVal value As Object)
            Me.itemField = value
        End Set
    End Property
End Class

<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe")> _
Public Class ImpostoCofinsTributadoAliquota

    Private _CST As CstImpostoCofinsAliquota

    Private _vBC As String

    Private _pCOFINS As String

    Private _vCOFINS As String

    ''' <summary>
    ''' Parameterless constructor for XmlSerializer, which needs one to rebuild the object; it
    ''' leaves every field unset.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(cst As CstImpostoCofinsAliquota, baseCalculo As Decimal, percentualAliquota As Decimal, valorTributo As Decimal)
        ' Gives "." as the decimal point and no group separator, so N2 turns 1234.5 into "1234.50"
        ' and a rate of 7.6 into "7.60"; extra decimals are rounded, e.g. 0.657 becomes "0.66".
        Dim usaPonto As New System.Globalization.CultureInfo("en-US", False)
        usaPonto.NumberFormat.NumberGroupSeparator = ""

        Me.CST = cst
        vBC = baseCalculo.ToString("N2", usaPonto)
        pCOFINS = percentualAliquota.ToString("N2", usaPonto)
        vCOFINS = valorTributo.ToString("N2", usaPonto)
    End Sub

    Public Property CST() As CstImpostoCofinsAliquota
        Get
            Return Me._CST
        End Get
        Set(value As CstImpostoCofinsAliquota)
            Me._CST = value
        End Set
    End Property

    Public Property vBC() As String
        Get
            Return Me._vBC
        End Get
        Set(ByVal value As String)
            Me._vBC = value
        End Set
    End Property

    Public Property pCOFINS() As String
        Get
            Return Me._pCOFINS
        End Get
        Set(ByVal value As String)
            Me._pCOFINS = value
        End Set
    End Property

    Public Property vCOFINS() As String
        Get
            Return Me._vCOFINS
        End Get
        Set(ByVal value As String)
            Me._vCOFINS = value
        End Set
    End Property
End Class

''' <summary>
''' Non-taxed variant: only the CST is written, with no base, rate or value.
''' </summary>
<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe"), _
 System.Runtime.Serialization.DataContractAttribute()> _
Public Class ImpostoCofinsNaoTributado

    Private _CST As TNFeInfNFeDetImpostoCOFINSCOFINSNTCST

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal cst As TNFeInfNFeDetImpostoCOFINSCOFINSNTCST)
        Me.CST = cst
    End Sub

    Public Property CST() As TNFeInfNFeDetImpostoCOFINSCOFINSNTCST
        Get
            Return Me._CST
        End Get
        Set(ByVal value As TNFeInfNFeDetImpostoCOFINSCOFINSNTCST)
            Me._CST = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe")> _
Public Class ImpostoCofinsOutros

    Private _CST As TNFeInfNFeDetImpostoCOFINSCOFINSOutrCST

    ''' <summary>
    ''' Items and ItemsElementName are parallel arrays: entry i of the second names the element that
    ''' writes entry i of the first, so both must keep the same length and order.
    ''' </summary>
    Private _Items As String()

    Private _ItemsElementName() As ItemsChoiceType3

    Private _vCOFINS As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only CST and the COFINS value are set here; Items stays Nothing until CofinsSobreValor or
    ''' CofinsSobreQuantidade is called, and if neither is, only CST and vCOFINS are written.
    ''' </summary>
    Public Sub New(cst As TNFeInfNFeDetImpostoCOFINSCOFINSOutrCST, valorCofins As Decimal)
        Dim usaPonto As New System.Globalization.CultureInfo("en-US", False)
        usaPonto.NumberFormat.NumberGroupSeparator = ""
        Me.CST = cst
        vCOFINS = valorCofins.ToString("N2", usaPonto)
    End Sub

    ''' <summary>
    ''' Replaces both arrays, so calling it after CofinsSobreQuantidade drops the quantity pair;
    ''' e.g. base 1000 and rate 7.6 give Items {"1000.00","7.60"} named vBC and pCOFINS.
    ''' </summary>
    Public Sub CofinsSobreValor(valorBaseCalculo As Decimal, percentualAliquota As Decimal)
        Dim usaPonto As New System.Globalization.CultureInfo("en-US", False)
        usaPonto.NumberFormat.NumberGroupSeparator = ""

        Dim campos(1) As String
        campos(0) = valorBaseCalculo.ToString("N2", usaPonto)
        campos(1) = percentualAliquota.ToString("N2", usaPonto)

        Dim campoTipo(1) As ItemsChoiceType3
        campoTipo(0) = ItemsChoiceType3.vBC
        campoTipo(1) = ItemsChoiceType3.pCOFINS

        Items = campos
        ItemsElementName = campoTipo
    End Sub

    ''' <summary>
    ''' Same shape as the value case but named qBCProd and vAliqProd; both numbers use N2, so a
    ''' quantity of 3.5 and a rate of 0.25 become "3.50" and "0.25".
    ''' </summary>
    Public Sub CofinsSobreQuantidade(quantidadeVendida As Decimal, aliquotaEmReais As Decimal)
        Dim usaPonto As New System.Globalization.CultureInfo("en-US", False)
        usaPonto.NumberFormat.NumberGroupSeparator = ""

        Dim campos(1) As String
        campos(0) = quantidadeVendida.ToString("N2", usaPonto)
        campos(1) = aliquotaEmReais.ToString("N2", usaPonto)

        Dim campoTipo(1) As ItemsChoiceType3
        campoTipo(0) = ItemsChoiceType3.qBCProd
        campoTipo(1) = ItemsChoiceType3.vAliqProd

        Items = campos
        ItemsElementName = campoTipo
    End Sub

    Public Property CST() As TNFeInfNFeDetImpostoCOFINSCOFINSOutrCST
        Get
            Return Me._CST
        End Get
        Set(value As TNFeInfNFeDetImpostoCOFINSCOFINSOutrCST)
            Me._CST = value
        End Set
    End Property

    ''' <summary>
    ''' Four element names share one string array; XmlChoiceIdentifier reads ItemsElementName to
    ''' know which name to use for each entry.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("pCOFINS", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("qBCProd", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("vAliqProd", GetType(String)), _
     System.Xml.Serialization.XmlElementAttribute("vBC", GetType(String)), _
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
    Public Property Items() As String()
        Get
            Return Me._Items
        End Get
        Set(value As String())
            Me._Items = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this array out of the XML; it only steers the element names used for Items.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), _
     System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemsElementName() As ItemsChoiceType3()
        Get
            Return Me._ItemsElementName
        End Get
        Set(value As ItemsChoiceType3())
            Me._ItemsElementName = value
        End Set
    End Property

    Public Property vCOFINS() As String
        Get
            Return Me._vCOFINS
        End Get
        Set(value As String)
            Me._vCOFINS = value
        End Set
    End Property
End Class
