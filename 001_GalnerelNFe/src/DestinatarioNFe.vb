' Holds the recipient block of an electronic invoice in the shape XmlSerializer writes under the
' portal fiscal namespace, with one field per XML element. The recipient's identifier goes into
' Item, and ItemElementName decides whether it is written as CNPJ, CPF or idEstrangeiro, so the
' two must be set together. Endereco builds a fresh address from loose arguments, normalizing them
' on the way, and hands back the owning invoice so calls can be chained from it.
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports Galnerel.NFe.Core
<System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.portalfiscal.inf.br/nfe")> _
Public Class DestinatarioNFe
    ''' <summary>
    ''' Owning invoice, given only by the one-argument constructor and returned by Endereco; it
    ''' stays Nothing after the parameterless constructor, which XmlSerializer uses to rebuild the
    ''' object. Being private, it is not written to the XML.
    ''' </summary>
    Private _Nota As NotaFiscalEletronica
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal nota As NotaFiscalEletronica)
        _Nota = nota
    End Sub

    Private _Item As String

    Private _ItemElementName As TipoPessoa

    Private _xNome As String

    Private _enderDest As EnderecoDestinatario

    Private _indIEDest As TNFeInfNFeDestIndIEDest

    Private _IE As String

    Private _ISUF As String

    Private _IM As String

    Private _email As String

    ''' <summary>
    ''' XmlChoiceIdentifier makes the serializer read ItemElementName to pick which of the three
    ''' element names wraps this single string, so the same digits come out as a CNPJ or a CPF
    ''' element depending on that choice.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("CNPJ", GetType(String))> _
    <System.Xml.Serialization.XmlElementAttribute("idEstrangeiro", GetType(String))> _
    <System.Xml.Serialization.XmlElementAttribute("CPF", GetType(String))> _
    <System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
    Public Property Item() As String
        Get
            Return Me._Item
        End Get
        Set(ByVal value As String)
            Me._Item = value
        End Set
    End Property

    ''' <summary>
    ''' Kept out of the XML itself; it only steers the element name used for Item, and its default
    ''' enum value applies if it is never set.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ItemElementName() As TipoPessoa
        Get
            Return Me._ItemElementName
        End Get
        Set(ByVal value As TipoPessoa)
            Me._ItemElementName = value
        End Set
    End Property

    ''' <summary>
    ''' Nome do destinatário
    ''' </summary>
    Public Property xNome() As String
        Get
            Return Me._xNome
        End Get
        Set(ByVal value As String)
            Me._xNome = value
        End Set
    End Property

    ''' <summary>
    ''' Dados do endereço do destinatário
    ''' </summary>
    Public Property enderDest() As EnderecoDestinatario
        Get
            Return Me._enderDest
        End Get
        Set(ByVal value As EnderecoDestinatario)
            Me._enderDest = value
        End Set
    End Property

    ''' <summary>
    ''' Indica que contribuinte icms
    ''' </summary>
    Public Property indIEDest() As TNFeInfNFeDestIndIEDest
        Get
            Return Me._indIEDest
        End Get
        Set(ByVal value As TNFeInfNFeDestIndIEDest)
            Me._indIEDest = value
        End Set
    End Property

    Public Property IE() As String
        Get
            Return Me._IE
        End Get
        Set(ByVal value As String)
            Me._IE = value
        End Set
    End Property

    Public Property ISUF() As String
        Get
            Return Me._ISUF
        End Get
        Set(ByVal value As String)
            Me._ISUF = value
        End Set
    End Property

    Public Property IM() As String
        Get
            Return Me._IM
        End Get
        Set(ByVal value As String)
            Me._IM = value
        End Set
    End Property

    Public Property email() As String
        Get
            Return Me._email
        End Get
        Set(ByVal value As String)
            Me._email = value
        End Set
    End Property


    ''' <summary>
    ''' Adiciona um endereço para o destinatário do produto ou serviço
    ''' </summary>
    Public Function Endereco(ByVal cep As String, ByVal codigoMunicipio As Integer, codigoPais As Integer, ByVal fone As String, numero As String, uf As String, bairro As String, cpl As String, logradouro As String, municipio As String, pais As String) As NotaFiscalEletronica
        ' Matches any character outside 0-9, so Replace with an empty string keeps digits only: a
        ' CEP of "01310-100" becomes "01310100" and a phone of "(11) 3333-4444" becomes
        ' "1133334444".
        Dim removeCaracteresNaoNumericos As Regex = New Regex(pattern:="[^0-9]", options:=RegexOptions.Compiled)
        ' Each call discards any earlier address rather than merging into it.
        enderDest = New EnderecoDestinatario()
        ' Blank or whitespace-only text becomes Nothing, so the element is left out of the XML
        ' instead of being written empty; the trimmed text fields below follow the same rule.
        enderDest.CEP = If(String.IsNullOrWhiteSpace(cep), Nothing, removeCaracteresNaoNumericos.Replace(cep, ""))
        enderDest.cMun = IIf(String.IsNullOrWhiteSpace(codigoMunicipio), Nothing, codigoMunicipio)
        enderDest.cPais = codigoPais
        ' Always marked present, so the country code is written even when it is zero.
        enderDest.cPaisSpecified = True
        enderDest.fone = If(String.IsNullOrWhiteSpace(fone), Nothing, removeCaracteresNaoNumericos.Replace(fone, ""))
        enderDest.nro = If(String.IsNullOrWhiteSpace(numero), Nothing, numero.Trim())
        ' Copied as given, with no trimming or blank check.
        enderDest.UF = uf
        enderDest.xBairro = If(String.IsNullOrWhiteSpace(bairro), Nothing, bairro.Trim())
        enderDest.xCpl = If(String.IsNullOrWhiteSpace(cpl), Nothing, cpl.Trim())
        enderDest.xLgr = If(String.IsNullOrWhiteSpace(logradouro), Nothing, logradouro.Trim())
        enderDest.xMun = If(String.IsNullOrWhiteSpace(municipio), Nothing, municipio.Trim())
        enderDest.xPais = If(String.IsNullOrWhiteSpace(pais), Nothing, pais.Trim())
        ' Returns the owning invoice, or Nothing if this recipient came from the parameterless
        ' constructor.
        Return _Nota
    End Function
End Class
