' Maps the nfeProc XML root in the portal fiscal namespace to an object that XmlSerializer can
' read and write. It pairs a nota, held in the NFe element, with its protocol, held in the protNFe
' element. versao is written as an XML attribute rather than as a child element.
Imports System
Imports System.Runtime.InteropServices

Namespace NotaProcessada

  '''<remarks/>
  <Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
  Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
  Global.System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.portalfiscal.inf.br/nfe"), _
  Global.System.Xml.Serialization.XmlRootAttribute("nfeProc", [Namespace]:="http://www.portalfiscal.inf.br/nfe", IsNullable:=False)> _
  <Global.System.Serializable()> _
  Public Class NFeProcessada

    ''' <summary>
    ''' Backing field for NFe. It stays Nothing when the deserialized XML has no NFe element.
    ''' </summary>
    Private nFeField As NotaFiscalEletronica
    Private protNFeField As Core.ProtocoloNFe
    ''' <summary>
    ''' Written as the versao attribute of nfeProc and kept as plain text, never parsed or checked.
    ''' </summary>
    Private versaoField As String

    '''<remarks/>
    Public Property NFe() As NotaFiscalEletronica
      Get
        Return Me.nFeField
      End Get
      Set(value As NotaFiscalEletronica)
        Me.nFeField = value
      End Set
    End Property

    '''<remarks/>
    Public Property protNFe() As Core.ProtocoloNFe
      Get
        Return Me.protNFeField
      End Get
      Set(value As Core.ProtocoloNFe)
        Me.protNFeField = value
      End Set
    End Property

    '''<remarks/>
    <Global.System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property versao() As String
      Get
        Return Me.versaoField
      End Get
      Set(value As String)
        Me.versaoField = value
      End Set
    End Property

  End Class

End Namespace
