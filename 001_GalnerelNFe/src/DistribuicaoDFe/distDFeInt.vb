Imports System.Xml.Serialization
Imports Galnerel.NFe.Core

Namespace NFeDistribuicaoDFe

    ''' <summary>
    ''' Pedido de distribuição de DF-e de interesse (NF-e, leiaute 1.01).
    ''' </summary>
    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe"),
     XmlRoot([Namespace]:="http://www.portalfiscal.inf.br/nfe", IsNullable:=False)>
    Public Class distDFeInt
        ''' <summary>
        ''' Serialized through its XmlEnum text, so Homologacao is written as 2 rather than as the
        ''' member name.
        ''' </summary>
        Public tpAmb As TipoAmbiente
        ''' <summary>
        ''' Written as the IBGE number of the member, for example PR as 41.
        ''' </summary>
        Public cUFAutor As CodigoUfIbge
        ''' <summary>
        ''' The serializer takes the element name from TipoPessoa, so the same string comes out as
        ''' CNPJ or CPF; its digits are not checked here.
        ''' </summary>
        <XmlElement("CNPJ", GetType(String)), XmlElement("CPF", GetType(String)), XmlChoiceIdentifier("TipoPessoa")>
        Public cpfCnpj As String
        ''' <summary>
        ''' Kept out of the XML itself. Left unset, it is CNPJ, the enum's first member. Its member
        ''' names must match the two element names above.
        ''' </summary>
        <XmlIgnore> Public TipoPessoa As TipoPessoa
        ''' <summary>
        ''' The runtime type of the assigned object picks the element: distNSU, consNSU or
        ''' consChNFe. An object of any other type makes serialization fail.
        ''' </summary>
        <XmlElement("distNSU", GetType(distDFeIntDistNSU)), XmlElement("consNSU", GetType(distDFeIntConsNSU)), XmlElement("consChNFe", GetType(distDFeIntConsChNFe))>
        Public consulta As Object
        ''' <summary>
        ''' Versao101 is the only member and also the zero value, so versao="1.01" is written even
        ''' when it is never assigned.
        ''' </summary>
        <XmlAttribute> Public versao As TVerDistDFe
    End Class

    ''' <summary>
    ''' Documentos com NSU acima de ultNSU; o leiaute pede o NSU com 15 dígitos.
    ''' </summary>
    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class distDFeIntDistNSU
        Private ultNSUField As String
        Public Property ultNSU As String
            Get
                Return ultNSUField
            End Get
            Set(value As String)
                ' Zero-fills on the left: 0 becomes fifteen zeros, and 123 becomes twelve zeros
                ' followed by 123. A longer value is kept as it is, and assigning Nothing throws.
                ultNSUField = value.PadLeft(15, "0"c)
            End Set
        End Property
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class distDFeIntConsNSU
        Private NSUField As String
        Public Property NSU As String
            Get
                Return NSUField
            End Get
            Set(value As String)
                ' Same left padding to 15 digits as ultNSU.
                NSUField = value.PadLeft(15, "0"c)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Key lookup exists only for NF-e, and the chNFe text is sent without padding or checks.
    ''' </summary>
    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class distDFeIntConsChNFe
        Public chNFe As String
    End Class

    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Enum TVerDistDFe
        <XmlEnum("1.01")> Versao101
    End Enum

    ''' <summary>
    ''' Used only as the choice identifier, so it is left out of any generated schema.
    ''' </summary>
    <XmlType(IncludeInSchema:=False)>
    Public Enum TipoPessoa
        CNPJ
        CPF
    End Enum

End Namespace

Namespace CTeDistribuicaoDFe

    ''' <summary>
    ''' Pedido de distribuição de DF-e de interesse (CT-e, leiaute 1.00).
    ''' </summary>
    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/cte"),
     XmlRoot([Namespace]:="http://www.portalfiscal.inf.br/cte", IsNullable:=False)>
    Public Class distDFeInt
        Public tpAmb As TipoAmbiente
        Public cUFAutor As CodigoUfIbge
        <XmlElement("CNPJ", GetType(String)), XmlElement("CPF", GetType(String)), XmlChoiceIdentifier("TipoPessoa")>
        Public cpfCnpj As String
        <XmlIgnore> Public TipoPessoa As TipoPessoa
        ''' <summary>
        ''' Only the two NSU queries are allowed for CT-e; there is no key element.
        ''' </summary>
        <XmlElement("distNSU", GetType(distDFeIntDistNSU)), XmlElement("consNSU", GetType(distDFeIntConsNSU))>
        Public consulta As Object
        <XmlAttribute> Public versao As TVerDistDFe
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/cte")>
    Public Class distDFeIntDistNSU
        Private ultNSUField As String
        Public Property ultNSU As String
            Get
                Return ultNSUField
            End Get
            Set(value As String)
                ultNSUField = value.PadLeft(15, "0"c)
            End Set
        End Property
    End Class

    <XmlType(AnonymousType:=True, [Namespace]:="http://www.portalfiscal.inf.br/cte")>
    Public Class distDFeIntConsNSU
        Private NSUField As String
        Public Property NSU As String
            Get
                Return NSUField
            End Get
            Set(value As String)
                NSUField = value.PadLeft(15, "0"c)
            End Set
        End Property
    End Class

    <XmlType([Namespace]:="http://www.portalfiscal.inf.br/cte")>
    Public Enum TVerDistDFe
        ''' <summary>
        ''' Writes 1.00, unlike the 1.01 of the NF-e request.
        ''' </summary>
        <XmlEnum("1.00")> Versao100
    End Enum

    <XmlType(IncludeInSchema:=False)>
    Public Enum TipoPessoa
        CNPJ
        CPF
    End Enum

End Namespace
