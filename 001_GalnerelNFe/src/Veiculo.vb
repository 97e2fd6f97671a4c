''' <summary>
''' Vehicle data serialized into the portal fiscal namespace, holding a plate, a state code and
''' RNTC. The parameterless constructor lets XmlSerializer build the object, while the two-argument
''' constructor normalizes the plate first.
''' </summary>
<Global.System.Serializable(), _
Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
Global.System.ComponentModel.DesignerCategoryAttribute("code"), _
Global.System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe")> _
Public Class Veiculo

  Private _placa As String
  Private _UF As Nfe.Core.SiglaUf
  Private _RNTC As String

  Public Sub New()

  End Sub

  Public Sub New(placa As String, siglaUf As Core.SiglaUf)
    ' Strips hyphens and uppercases the plate, so "abc-1234" becomes "ABC1234". The placa setter
    ' itself does no such normalization, and a Nothing plate throws here.
    Me.placa = placa.Replace("-", "").ToUpper
    Me.UF = siglaUf
  End Sub

  ''' <remarks/>
  Public Property placa() As String
    Get
      Return Me._placa
    End Get
    Set(ByVal value As String)
      Me._placa = value
    End Set
  End Property

  ''' <remarks/>
  Public Property UF() As Core.SiglaUf
    Get
      Return Me._UF
    End Get
    Set(ByVal value As Core.SiglaUf)
      Me._UF = value
    End Set
  End Property

  ''' <remarks/>
  Public Property RNTC() As String
    Get
      Return Me._RNTC
    End Get
    Set(ByVal value As String)
      Me._RNTC = value
    End Set
  End Property
End Class
