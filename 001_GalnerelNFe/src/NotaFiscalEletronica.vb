' Builds the object model of an NF-e or NFC-e that is serialized as the root "NFe" element,
' together with its signature and supplementary data. A caller fills the "infNFe" part section by
' section through builder methods. Most of them return the note itself so calls can be chained,
' while the party and address methods return the section they just built. The totals, transport
' and billing methods create their container on first use, so later calls add to it rather than
' replacing it. Identificacao has to run before PossuiTransporte, which reads the identification
' section it stores.
Imports System.Xml.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Galnerel.NFe.Core
Imports System.Xml
Imports System.Xml.Schema
Imports System.Collections.Generic
Imports Galnerel.NFe.Assinatura

''' <summary>
''' The XmlRoot and XmlType attributes give the serialized root element the name "NFe" in the
''' portalfiscal namespace. DebuggerStepThrough makes the debugger step over these members instead
''' of into them.
''' </summary>
<System.Serializable(), _
 System.Diagnostics.DebuggerStepThrough(), _
 System.ComponentModel.DesignerCategory("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe"), _
 System.Xml.Serialization.XmlRootAttribute("NFe", [Namespace]:="http://www.portalfiscal.inf.br/nfe", IsNullable:=False)> _
Public Class [NotaFiscalEletronica]

    ''' <summary>
    ''' Holds every installment added through AdicionarParcela on this instance, in call order.
    ''' Because the field is private, the XML serializer ignores it, and the list lives only as long
    ''' as this object does.
    ''' </summary>
    Private _listaDuplicatas As List(Of DuplicatasCobrancaNFe)
    ''' <summary>
    ''' Only the "infNFe" part is created here, stamped with layout version "4.00". Every section
    ''' inside it starts as Nothing until one of the builder methods fills it.
    ''' </summary>
    Public Sub New()
        InformacoesNfe = New InformacoesNFe With {.versao = "4.00"}
    End Sub
    ''' <summary>
    ''' Serialized as the "infNFe" element. Every builder method in this class writes into this
    ''' object, so it must not be replaced with Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("infNFe")> _
    Public Property InformacoesNfe() As InformacoesNFe

    ''' <summary>
    ''' Lives in the XML-DSig namespace. No method in this class fills it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.w3.org/2000/09/xmldsig#")> _
    Public Property Signature() As SignatureType

    Public Function Identificacao(codigoUF As Core.CodigoUfIbge, codigoNumericoNfe As Integer, naturezaOperacao As String, _
                                  serie As Integer, numeroDocumentoFiscal As Integer, _
                                  dataEmissao As Date, dataSaidaMercadorias As Date, _
                                  tipoNota As TipoDocumentoFiscal, codigoMunicipioIBGE As String, _
                                  formatoDanfe As FormatoImpressaoDanfe, formaEmissaoNFe As FormaEmissaoNFe, _
                                  digitoVerificador As Integer, ambiente As Core.TipoAmbiente, _
                                  finalidade As FinalidadeNFe, processoEmissao As ProcessoEmissao, _
                                  indicadorDestino As TNFeInfNFeIdeIdDest,
                                  versaoAplicativo As String, indicadorConsumidor As TNFeInfNFeIdeIndFinal,
                                  modeloDocumento As Core.ModeloDocumento, indicadorPresencial As TNFeInfNFeIdeIndPres) As NotaFiscalEletronica


        ' cNF is zero-padded to eight digits, so 1234 becomes "00001234". Both date/times use ISO
        ' form with the UTC offset; the "zzz" specifier yields an offset such as "-03:00" after
        ' the seconds.
        Dim identificacaoNota As New IdentificacaoNFe() With {.natOp = naturezaOperacao, _
                                                              .cUF = codigoUF, _
                                                              .cNF = String.Format("{0:00000000}", codigoNumericoNfe), _
                                                              .mod = modeloDocumento, _
                                                              .serie = serie, _
                                                              .nNF = numeroDocumentoFiscal, _
                                                              .dhEmi = dataEmissao.ToString("yyyy-MM-ddTHH:mm:sszzz"), _
                                                              .tpNF = tipoNota, _
                                                              .cMunFG = codigoMunicipioIBGE, _
                                                              .tpImp = formatoDanfe, _
                                                              .tpEmis = formaEmissaoNFe, _
                                                              .cDV = digitoVerificador, _
                                                              .tpAmb = ambiente, _
                                                              .finNFe = finalidade, _
                                                              .procEmi = processoEmissao, _
                                                              .verProc = versaoAplicativo, _
                                                              .idDest = indicadorDestino,
                                                              .indFinal = indicadorConsumidor,
                                                              .indPres = indicadorPresencial}

        ' An NFC-e never carries an exit/entry date/time. For other models, Date.MinValue stands
        ' for "no date" and also leaves dhSaiEnt as Nothing.
        If modeloDocumento <> Galnerel.NFe.Core.ModeloDocumento.NFCe Then
            If dataSaidaMercadorias <> Date.MinValue Then
                identificacaoNota.dhSaiEnt = dataSaidaMercadorias.ToString("yyyy-MM-ddTHH:mm:sszzz")
            Else
                identificacaoNota.dhSaiEnt = Nothing
            End If
        Else
            identificacaoNota.dhSaiEnt = Nothing
        End If

        ' Each call replaces the whole identification section. The note itself is returned so the
        ' chain can continue.
        InformacoesNfe.ide = identificacaoNota
        Return Me
    End Function

    Public Function Emitente(cpfcnpj As String, nome As String, _
                               fantasia As String, ie As String, crt As CodigoRegimeTributario, _
                               inscricaoEstadualST As String, inscricaoMunicipal As String, cnae As String) As EmitenteNFe
        ' Only digits are kept, so punctuation such as dots, slashes and dashes is stripped before
        ' the length test below.
        Dim objetoRegex = New Regex("[^0-9]", RegexOptions.Compiled)
        Dim emitenteNota As New EmitenteNFe(Me)

        emitenteNota.Item = objetoRegex.Replace(cpfcnpj, "")

        ' Exactly 11 digits selects CPF. Any other length, including 14, 13 or zero, is labelled
        ' CNPJ.
        If emitenteNota.Item.Length = 11 Then
            emitenteNota.ItemElementName = TipoPessoa.CPF
        Else
            emitenteNota.ItemElementName = TipoPessoa.CNPJ
        End If

        emitenteNota.CRT = crt
        emitenteNota.IE = ie
        ' Blank optional texts become Nothing rather than empty strings. Names are trimmed, while
        ' CNAE, IEST and IM are kept as given when not blank.
        emitenteNota.xFant = If(String.IsNullOrWhiteSpace(fantasia), Nothing, fantasia.Trim())
        emitenteNota.xNome = If(String.IsNullOrWhiteSpace(nome), Nothing, nome.Trim())
        emitenteNota.CNAE = If(String.IsNullOrWhiteSpace(cnae), Nothing, cnae)
        emitenteNota.IEST = If(String.IsNullOrWhiteSpace(inscricaoEstadualST), Nothing, inscricaoEstadualST)
        emitenteNota.IM = If(String.IsNullOrWhiteSpace(inscricaoMunicipal), Nothing, inscricaoMunicipal)

        ' The new issuer section is returned, not the note, so further calls on the note need the
        ' original reference.
        InformacoesNfe.emit = emitenteNota
        Return InformacoesNfe.emit

    End Function

    Public Function Destinatario(cpfcnpj As String, nome As String, ie As String, _
                                 email As String, suframa As String, TipoRamoAtividade As Integer) As DestinatarioNFe
        Dim objetoRegex = New Regex("[^0-9]", RegexOptions.Compiled)
        Dim destinatarioNota As New DestinatarioNFe(Me)

        ' As in Emitente, only the digits of the document are kept, and 11 of them select CPF.
        destinatarioNota.Item = objetoRegex.Replace(cpfcnpj, "")

        If destinatarioNota.Item.Length = 11 Then
            destinatarioNota.ItemElementName = TipoPessoa.CPF
        Else
            destinatarioNota.ItemElementName = TipoPessoa.CNPJ
        End If

        ' An empty document marks a foreign recipient. Its stripped Item is "", so its length
        ' matches neither 11 nor 14, and the indIEDest chain below reaches the foreign branch.
        If String.IsNullOrEmpty(cpfcnpj) Then
            destinatarioNota.ItemElementName = TipoPessoa.idEstrangeiro
        End If

        If Not String.IsNullOrWhiteSpace(email) Then
            destinatarioNota.email = email
        End If

        ' Branches are tried in order and the first match wins. The literal "ISENTO" is compared
        ' case-sensitively and clears the IE. With a CPF, a non-blank IE counts as an ICMS
        ' contributor unless TipoRamoAtividade is 9. Without an IE, a CPF or CNPJ is a
        ' non-contributor. A CNPJ with an IE and activity 9 is a non-contributor. Anything left
        ' over, such as a CNPJ with an IE and another activity, falls to ContribuinteIcms.
        destinatarioNota.IE = ie

        If ie = "ISENTO" Then
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.Isento
            destinatarioNota.IE = Nothing

        ElseIf destinatarioNota.Item.Length = 11 AndAlso Not String.IsNullOrWhiteSpace(destinatarioNota.IE) AndAlso TipoRamoAtividade <> 9 Then
            'CPF e possui inscricao estadual
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.ContribuinteIcms

        ElseIf destinatarioNota.Item.Length = 11 AndAlso Not String.IsNullOrWhiteSpace(destinatarioNota.IE) AndAlso TipoRamoAtividade = 9 Then
            'CPF e possui inscricao estadual
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.NaoContribuinte

        ElseIf destinatarioNota.Item.Length = 11 And String.IsNullOrWhiteSpace(destinatarioNota.IE) Then
            'CPF e não possui inscricao estadual
            destinatarioNota.IE = Nothing
            ' The blank IE is set to Nothing before the indicator, so no empty IE element is
            ' written.
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.NaoContribuinte

        ElseIf destinatarioNota.Item.Length = 14 And String.IsNullOrWhiteSpace(destinatarioNota.IE) Then
            'CNPJ e não possui inscricao estadual
            destinatarioNota.IE = Nothing
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.NaoContribuinte

        ElseIf destinatarioNota.Item.Length = 14 AndAlso Not String.IsNullOrWhiteSpace(destinatarioNota.IE) AndAlso TipoRamoAtividade = 9 Then
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.NaoContribuinte

        ElseIf destinatarioNota.ItemElementName = TipoPessoa.idEstrangeiro Then
            destinatarioNota.IE = Nothing
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.NaoContribuinte
        ELSE 
            ' Also covers a document whose digit count is neither 11 nor 14 but which has an IE.
            destinatarioNota.indIEDest = TNFeInfNFeDestIndIEDest.ContribuinteIcms
        End If

        destinatarioNota.xNome = If(String.IsNullOrWhiteSpace(nome), Nothing, nome.Trim())
        destinatarioNota.ISUF = If(String.IsNullOrWhiteSpace(suframa), Nothing, suframa.Trim())

        ' Replaces any previous recipient and returns the new section for further settings.
        InformacoesNfe.dest = destinatarioNota
        Return destinatarioNota
    End Function

    Public Function EnderecoDeEntrega(cpfcnpj As String, logradouro As String, numero As String, _
                       complemento As String, bairro As String, municipio As String, _
                       codigoMunicipio As String, uf As String, cPais As String, xPais As String, xNome As String, IE As String, fone As String, email As String, CEP As String) As Local
        ' The delivery location always starts as CNPJ and switches to CPF only on exactly 11
        ' digits.
        Dim entrega As New Local()
        Dim objetoRegex = New Regex("[^0-9]", RegexOptions.Compiled)
        entrega.Item = objetoRegex.Replace(cpfcnpj, "")
        entrega.ItemElementName = TipoPessoa.CNPJ


        If entrega.Item.Length = 11 Then
            entrega.ItemElementName = TipoPessoa.CPF
        End If

        ' Every text field except uf and codigoMunicipio is trimmed. Blank ones become Nothing, so
        ' each optional element is left out rather than written empty. uf is stored exactly as
        ' passed, even when blank.
        entrega.xNome = If(String.IsNullOrWhiteSpace(xNome), Nothing, xNome.Trim())
        entrega.xLgr = If(String.IsNullOrWhiteSpace(logradouro), Nothing, logradouro.Trim())
        entrega.nro = If(String.IsNullOrWhiteSpace(numero), Nothing, numero.Trim())
        entrega.xCpl = If(String.IsNullOrWhiteSpace(complemento), Nothing, complemento.Trim())
        entrega.xBairro = If(String.IsNullOrWhiteSpace(bairro), Nothing, bairro.Trim())
        entrega.cMun = If(String.IsNullOrWhiteSpace(codigoMunicipio), Nothing, codigoMunicipio)
        entrega.xMun = If(String.IsNullOrWhiteSpace(municipio), Nothing, municipio.Trim())
        entrega.UF = uf
        entrega.CEP = If(String.IsNullOrWhiteSpace(CEP), Nothing, CEP.Trim())
        entrega.cPais = If(String.IsNullOrWhiteSpace(cPais), Nothing, cPais.Trim())
        entrega.xPais = If(String.IsNullOrWhiteSpace(xPais), Nothing, xPais.Trim())
        entrega.fone = If(String.IsNullOrWhiteSpace(fone), Nothing, fone.Trim())
        entrega.email = If(String.IsNullOrWhiteSpace(email), Nothing, email.Trim())
        entrega.IE = If(String.IsNullOrWhiteSpace(IE), Nothing, IE.Trim())

        ' Overwrites any earlier delivery location on the note.
        InformacoesNfe.entrega = entrega
        Return entrega
    End Function

    Public Function EnderecoDeRetirada(cpfcnpj As String, logradouro As String, numero As String, _
                                       complemento As String, bairro As String, municipio As String, _
                                       codigoMunicipio As Integer, uf As String) As Local
        ' Same CPF/CNPJ rule as the delivery location, but with fewer fields. There are no name,
        ' CEP, country, phone, e-mail or IE fields here.
        Dim retirada As New Local()
        Dim objetoRegex = New Regex("[^0-9]", RegexOptions.Compiled)
        retirada.Item = objetoRegex.Replace(cpfcnpj, "")
        retirada.ItemElementName = TipoPessoa.CNPJ

        If retirada.Item.Length = 11 Then
            retirada.ItemElementName = TipoPessoa.CPF
        End If

        retirada.xLgr = If(String.IsNullOrWhiteSpace(logradouro), Nothing, logradouro.Trim())
        retirada.nro = If(String.IsNullOrWhiteSpace(numero), Nothing, numero.Trim())
        retirada.xCpl = If(String.IsNullOrWhiteSpace(complemento), Nothing, complemento.Trim())
        retirada.xBairro = If(String.IsNullOrWhiteSpace(bairro), Nothing, bairro.Trim())
        retirada.cMun = If(String.IsNullOrWhiteSpace(codigoMunicipio), 0, codigoMunicipio)
        retirada.xMun = If(String.IsNullOrWhiteSpace(municipio), Nothing, municipio.Trim())
        retirada.UF = uf

        ' Overwrites any earlier pickup location on the note.
        InformacoesNfe.retirada = retirada
        Return retirada
    End Function

    Public Function IcmsTotal(valorBaseCalculo As Decimal, baseCalculoSt As Decimal, valorCofins As Decimal, _
                              valorDesconto As Decimal, valorFrete As Decimal, valorIcms As Decimal, _
                              valorIi As Decimal, valorIpi As Decimal, valorNotaFiscal As Decimal, valorOutros As Decimal, _
                               valorPis As Decimal, valorProduto As Decimal, valorSeguro As Decimal, _
                              valorSt As Decimal, valorTotalTributos As Decimal, valorIcmsDesoneracao As Decimal, _
                              valorFundoCombatePobresaDest As Decimal, ValorIcmsUfDestinatario As Decimal,
                              ValorICMSUFRementente As Decimal, valorTotalFCP As Decimal,
                              valorTotalFCPST As Decimal, valorTotalFCPRet As Decimal, valorTotalIPIDevolucao As Decimal) As NotaFiscalEletronica

        ' The totals container is shared with IssqnTotal and TributosRetidos. Each of them creates
        ' it only when missing and then replaces just its own part, so they can be called in any
        ' order.
        If InformacoesNfe.total Is Nothing Then
            InformacoesNfe.total = New DadosTotaisNFe()
        End If

        ' Passing False ignores user overrides of the en-US culture. Clearing the group separator
        ' makes "N" yield plain two-decimal text with a dot, so 1234.5 becomes "1234.50" instead
        ' of "1,234.50".
        Dim cultureInfo = New System.Globalization.CultureInfo("en-US", False)
        cultureInfo.NumberFormat.NumberGroupSeparator = ""

        Dim totaisIcms As New ValoresTotaisIcms

        ' These amounts are always written, so a zero becomes "0.00" rather than being omitted.
        totaisIcms.vBC = valorBaseCalculo.ToString("N", cultureInfo)
        totaisIcms.vBCST = baseCalculoSt.ToString("N", cultureInfo)
        totaisIcms.vICMSDeson = valorIcmsDesoneracao.ToString("N", cultureInfo)
        totaisIcms.vCOFINS = valorCofins.ToString("N", cultureInfo)
        totaisIcms.vDesc = valorDesconto.ToString("N", cultureInfo)
        totaisIcms.vFrete = valorFrete.ToString("N", cultureInfo)
        totaisIcms.vICMS = valorIcms.ToString("N", cultureInfo)
        totaisIcms.vII = valorIi.ToString("N", cultureInfo)
        totaisIcms.vIPI = valorIpi.ToString("N", cultureInfo)
        totaisIcms.vNF = valorNotaFiscal.ToString("N", cultureInfo)
        totaisIcms.vOutro = valorOutros.ToString("N", cultureInfo)
        totaisIcms.vPIS = valorPis.ToString("N", cultureInfo)
        totaisIcms.vProd = valorProduto.ToString("N", cultureInfo)
        totaisIcms.vSeg = valorSeguro.ToString("N", cultureInfo)
        totaisIcms.vST = valorSt.ToString("N", cultureInfo)
        totaisIcms.vFCP = valorTotalFCP.ToString("N", cultureInfo)
        totaisIcms.vFCPST = valorTotalFCPST.ToString("N", cultureInfo)
        totaisIcms.vFCPSTRet = valorTotalFCPRet.ToString("N", cultureInfo)
        totaisIcms.vIPIDevol = valorTotalIPIDevolucao.ToString("N", cultureInfo)
        ' The three interstate destination fields are written only when the destination-state ICMS
        ' is positive. A nonzero poverty-fund or sender-state value is dropped when that amount is
        ' zero.
        If ValorIcmsUfDestinatario > 0 Then
            totaisIcms.vFCPUFDest = valorFundoCombatePobresaDest.ToString("N", cultureInfo)
            totaisIcms.vICMSUFDest = ValorIcmsUfDestinatario.ToString("N", cultureInfo)
            totaisIcms.vICMSUFRemet = ValorICMSUFRementente.ToString("N", cultureInfo)
        End If
        ' The approximate total tax is omitted unless it is above zero.
        If valorTotalTributos > 0 Then
            totaisIcms.vTotTrib = valorTotalTributos.ToString("N", cultureInfo)
        End If

        ' Replaces only the ICMS totals and leaves any ISSQN or retention totals already present.
        InformacoesNfe.total.ICMSTot = totaisIcms

        Return Me
    End Function

    Public Function IssqnTotal(valorBaseCalculo As Decimal, valorCofins As Decimal, valorIss As Decimal, _
                              valorPis As Decimal, valorServicos As Decimal, dataCompetencia As Date, _
                               Optional ValorIssqnRetido As Decimal = 0, Optional ValorISSQNDeducao As Decimal = 0, Optional ValorDescontoInCondicionado As Decimal = 0) As NotaFiscalEletronica

        If InformacoesNfe.total Is Nothing Then InformacoesNfe.total = New DadosTotaisNFe()

        Dim cultureInfo = New System.Globalization.CultureInfo("en-US", False)
        cultureInfo.NumberFormat.NumberGroupSeparator = ""

        Dim totaisIssqn As New ValoresTotaisISSQN

        ' Zero or negative amounts are left as Nothing instead of "0.00". Only the competence date
        ' is always set, in yyyy-MM-dd form.
        totaisIssqn.vBC = If(valorBaseCalculo > 0, valorBaseCalculo.ToString("N", cultureInfo), Nothing)
        totaisIssqn.vCOFINS = If(valorCofins > 0, valorCofins.ToString("N", cultureInfo), Nothing)
        totaisIssqn.vISS = If(valorIss > 0, valorIss.ToString("N", cultureInfo), Nothing)
        totaisIssqn.vPIS = If(valorPis > 0, valorPis.ToString("N", cultureInfo), Nothing)
        totaisIssqn.vServ = If(valorServicos > 0, valorServicos.ToString("N", cultureInfo), Nothing)
        totaisIssqn.dCompet = dataCompetencia.ToString("yyyy-MM-dd")
        ' The three optional amounts are set only when positive and otherwise keep the default of
        ' a new ValoresTotaisISSQN.
        If ValorISSQNDeducao > 0 Then
            totaisIssqn.vDeducao = ValorISSQNDeducao.ToString("N", cultureInfo)
        End If
        If ValorIssqnRetido > 0 Then
            totaisIssqn.vISSRet = ValorIssqnRetido.ToString("N", cultureInfo)
        End If
        If ValorDescontoInCondicionado > 0 Then
            totaisIssqn.vDescIncond = ValorDescontoInCondicionado.ToString("N", cultureInfo)
        End If
        ' Replaces only the ISSQN part of the shared totals container.
        InformacoesNfe.total.ISSQNtot = totaisIssqn

        Return Me
    End Function

    Public Function TributosRetidos(baseCalculoIrrf As Decimal, baseCalculoRetencaoPrevidencia As Decimal, _
                                    valorIrrf As Decimal, _
                                    valorRetidoCofins As Decimal, valorRetidoCsll As Decimal, _
                                    valorRetidoPis As Decimal, valorRetidoPrevidencia As Decimal) As NotaFiscalEletronica

        If InformacoesNfe.total Is Nothing Then
            InformacoesNfe.total = New DadosTotaisNFe()
        End If

        Dim cultureInfo = New System.Globalization.CultureInfo("en-US", False)
        cultureInfo.NumberFormat.NumberGroupSeparator = ""

        Dim retencoes As New TributosFederaisRetidos

        ' Each retained amount is written only when positive. A withheld value of 0 leaves its
        ' element Nothing.
        retencoes.vBCIRRF = If(baseCalculoIrrf > 0, baseCalculoIrrf.ToString("N", cultureInfo), Nothing)
        retencoes.vBCRetPrev = If(baseCalculoRetencaoPrevidencia > 0, baseCalculoRetencaoPrevidencia.ToString("N", cultureInfo), Nothing)
        retencoes.vIRRF = If(valorIrrf > 0, valorIrrf.ToString("N", cultureInfo), Nothing)
        retencoes.vRetCOFINS = If(valorRetidoCofins > 0, valorRetidoCofins.ToString("N", cultureInfo), Nothing)
        retencoes.vRetCSLL = If(valorRetidoCsll > 0, valorRetidoCsll.ToString("N", cultureInfo), Nothing)
        retencoes.vRetPIS = If(valorRetidoPis > 0, valorRetidoPis.ToString("N", cultureInfo), Nothing)
        retencoes.vRetPrev = If(valorRetidoPrevidencia > 0, valorRetidoPrevidencia.ToString("N", cultureInfo), Nothing)

        ' Replaces only the retention part of the shared totals container.
        InformacoesNfe.total.retTrib = retencoes

        Return Me
    End Function

    ''' <summary>
    ''' Sets only the freight mode on the transport section. Any transporter or volume data set
    ''' earlier stays in place.
    ''' </summary>
    Public Function TransporteDestinatario() As NotaFiscalEletronica
        If InformacoesNfe.transp Is Nothing Then
            InformacoesNfe.transp = New DadosTransporteNFe()
        End If
        InformacoesNfe.transp.modFrete = ModalidadeFrete.PorContaDestinatario
        Return Me
    End Function

    Public Function PossuiTransporte(volumes As Integer, especie As String, marca As String, _
                                     numeracao As String, pesoLiquido As Decimal, pesoBruto As Decimal, _
                                     cpfCnpjTransportador As String, razaoSocial As String, IE As String, _
                                     endereco As String, municipio As String, uf As Core.SiglaUf, _
                                     placaVeiculo As String, UfVeiculo As Core.SiglaUf, _
                                     modalidadeFrete As ModalidadeFrete) As NotaFiscalEletronica

        ' Reuses an existing transport section, but the transporter and the volume array are
        ' rebuilt on every call, so a second call replaces the first call's data.
        If InformacoesNfe.transp Is Nothing Then InformacoesNfe.transp = New DadosTransporteNFe

        Dim cultureInfo = New System.Globalization.CultureInfo("en-US", False)
        cultureInfo.NumberFormat.NumberGroupSeparator = ""

        InformacoesNfe.transp.modFrete = modalidadeFrete
        InformacoesNfe.transp.transporta = New DadosTransportadorNFe
        Dim objetoRegex = New Regex("[^0-9]", RegexOptions.Compiled)
        ' Only digits are kept. Eleven digits give a CPF without an IE, and fourteen give a CNPJ
        ' whose IE is kept unless blank. Any other length leaves Item as Nothing and does not set
        ' ItemElementName.
        InformacoesNfe.transp.transporta.Item = objetoRegex.Replace(cpfCnpjTransportador, "")

        If InformacoesNfe.transp.transporta.Item.Length = 11 Then
            InformacoesNfe.transp.transporta.ItemElementName = TipoPessoa.CPF
        Else If InformacoesNfe.transp.transporta.Item.Length = 14 Then
            InformacoesNfe.transp.transporta.ItemElementName = TipoPessoa.CNPJ
            InformacoesNfe.transp.transporta.IE = IE
            If String.IsNullOrWhiteSpace(IE) Then
                InformacoesNfe.transp.transporta.IE = Nothing
            end if
        Else
            InformacoesNfe.transp.transporta.Item = Nothing
        End If

        InformacoesNfe.transp.transporta.xNome = If(String.IsNullOrWhiteSpace(razaoSocial), Nothing, razaoSocial.Trim())
        InformacoesNfe.transp.transporta.xEnder = If(String.IsNullOrWhiteSpace(endereco), Nothing, endereco.Trim())
        InformacoesNfe.transp.transporta.xMun = If(String.IsNullOrWhiteSpace(municipio), Nothing, municipio.Trim())
        ' For a foreign state the UF is flagged as not specified and its value zeroed, and the IE
        ' is cleared even if the CNPJ branch above set it.
        If uf = SiglaUf.EX Then
            InformacoesNfe.transp.transporta.UFSpecified = False
            InformacoesNfe.transp.transporta.UF = 0
            InformacoesNfe.transp.transporta.IE = nothing
            Else
            InformacoesNfe.transp.transporta.UFSpecified = True 
            InformacoesNfe.transp.transporta.UF = uf
            End If

        ' Exactly one volume entry is written. Weights use "N3", so 12.5 becomes "12.500", and
        ' zero weights are still written as "0.000".
        Dim volumesTransportados(0) As VolumesTransportadosNFe
        volumesTransportados(0) = New VolumesTransportadosNFe
        volumesTransportados(0).esp = If(String.IsNullOrWhiteSpace(especie), Nothing, especie.Trim())
        volumesTransportados(0).marca = If(String.IsNullOrWhiteSpace(marca), Nothing, marca.Trim())
        volumesTransportados(0).nVol = If(String.IsNullOrWhiteSpace(numeracao), Nothing, numeracao.Trim())
        volumesTransportados(0).pesoB = pesoBruto.ToString("N3", cultureInfo)
        volumesTransportados(0).pesoL = pesoLiquido.ToString("N3", cultureInfo)
        volumesTransportados(0).qVol = volumes
        InformacoesNfe.transp.vol = volumesTransportados

        ' Reads ide.idDest, so Identificacao must already have run, or ide is Nothing and this
        ' line throws. A vehicle is attached only when a plate is given and the operation is not
        ' interstate. Otherwise any Items set earlier are left unchanged.
        If Not String.IsNullOrWhiteSpace(placaVeiculo) AndAlso InformacoesNfe.ide.idDest <> TNFeInfNFeIdeIdDest.OperacaoInterestadual Then

            ' The two arrays are parallel: one element name for each item, here a single vehicle
            ' tagged veicTransp.
            InformacoesNfe.transp.Items = New Object() {New Veiculo(placaVeiculo, UfVeiculo)}
            InformacoesNfe.transp.ItemsElementName = New TipoTransporte() {TipoTransporte.veicTransp}

        End If

        Return Me
    End Function

    Public Function TransporteSemFrete(volumes As Integer, especie As String, marca As String, _
                                       numeracao As String, pesoLiquido As Decimal, pesoBruto As Decimal, _
                                       modalidadeFrete As ModalidadeFrete) As NotaFiscalEletronica

        ' Everything happens only when no transport section exists yet. If TransporteDestinatario
        ' or PossuiTransporte ran first, this call changes nothing, not even the freight mode.
        If InformacoesNfe.transp Is Nothing Then
            InformacoesNfe.transp = New DadosTransporteNFe()

            Dim cultureInfo = New System.Globalization.CultureInfo("en-US", False)
            cultureInfo.NumberFormat.NumberGroupSeparator = ""

            InformacoesNfe.transp.modFrete = modalidadeFrete
            Dim volumesTransportados(0) As VolumesTransportadosNFe
            volumesTransportados(0) = New VolumesTransportadosNFe

            volumesTransportados(0).esp = If(String.IsNullOrWhiteSpace(especie), Nothing, especie.Trim())
            volumesTransportados(0).marca = If(String.IsNullOrWhiteSpace(marca), Nothing, marca.Trim())
            volumesTransportados(0).nVol = If(String.IsNullOrWhiteSpace(numeracao), Nothing, numeracao.Trim())
            ' Unlike PossuiTransporte, zero weights stay Nothing here, and a zero volume count
            ' leaves qVol unset.
            volumesTransportados(0).pesoB = If(pesoBruto > 0, pesoBruto.ToString("N3", cultureInfo), Nothing)
            volumesTransportados(0).pesoL = If(pesoLiquido > 0, pesoLiquido.ToString("N3", cultureInfo), Nothing)

            If volumes > 0 Then
                volumesTransportados(0).qVol = volumes
            End If
            ' The volume array is attached only when at least one of gross weight, net weight or
            ' count has a value. Species, brand and numbering alone are not enough.
            If volumesTransportados(0).pesoB IsNot Nothing Or volumesTransportados(0).pesoL IsNot Nothing Or volumesTransportados(0).qVol IsNot Nothing Then
                InformacoesNfe.transp.vol = volumesTransportados
            End If
        End If


        Return Me
    End Function

    Public Function Observacoes(informacoesFisco As String, observacao As String) As NotaFiscalEletronica
        ' A new additional-information section always replaces the old one. When both texts are
        ' blank, an empty section is still attached.
        Dim obs As New InformacoesAdicionaisNFe
        If Not String.IsNullOrWhiteSpace(informacoesFisco) Then
            obs.infAdFisco = FormatarObservacao(informacoesFisco)
        End If
        If Not String.IsNullOrWhiteSpace(observacao) Then
            obs.infCpl = FormatarObservacao(observacao)
        End If
        InformacoesNfe.infAdic = obs
        Return Me
    End Function

    ''' <summary>
    ''' Turns line breaks into the literal text "&amp;#xD;". For example, "A\r\nB" comes back as
    ''' "A&amp;#xD;B". The placeholders are plain ASCII, so they pass unchanged through the byte
    ''' conversion below, which only touches the remaining characters.
    ''' </summary>
    Private Function FormatarObservacao(obs As String) As String
        If String.IsNullOrWhiteSpace(obs) Then Return String.Empty
        Dim rgx = New Regex("(?:\r\n|\n|\r)", RegexOptions.Compiled)

        Dim entidadeQuebraLinha As String = "&#xD;"
        Dim entidadeQuebraLinhaSemEComercial As String = "#xD;"

        Const QUEBRA_DE_LINHA_POR_CARACTERES_1 As String = "[QUEBRA_DE_LINHA_1]"
        Const QUEBRA_DE_LINHA_POR_CARACTERES_2 As String = "[QUEBRA_DE_LINHA_2]"

        ' Every real line break (CRLF, LF or a lone CR) becomes a placeholder here and comes
        ' back below as the literal text "&#xD;". Input that already contains either
        ' placeholder text is turned into that line-break text the same way.
        obs = rgx.Replace(obs, QUEBRA_DE_LINHA_POR_CARACTERES_1)
        obs = obs.Replace(entidadeQuebraLinha, QUEBRA_DE_LINHA_POR_CARACTERES_1)
        ' "#xD;" is also part of "&#xD;", so the full entity has to be replaced first.
        ' Swapping these two lines would leave a stray "&" before the second placeholder.
        obs = obs.Replace(entidadeQuebraLinhaSemEComercial, QUEBRA_DE_LINHA_POR_CARACTERES_2)

        ' Characters that ISO-8859-1 cannot encode become '?' here. The bytes are then decoded
        ' with the process default encoding, so accented letters come out differently depending on
        ' that encoding.
        Dim characteresIso88591Bytes = Encoding.GetEncoding("ISO-8859-1").GetBytes(obs)
        obs = Encoding.Default.GetString(characteresIso88591Bytes)

        obs = obs.Replace(QUEBRA_DE_LINHA_POR_CARACTERES_1, entidadeQuebraLinha)
        obs = obs.Replace(QUEBRA_DE_LINHA_POR_CARACTERES_2, entidadeQuebraLinhaSemEComercial)

        ' Trim runs after the breaks have become entity text, so a trailing line break survives as
        ' "&#xD;" and only real spaces and tabs are removed.
        Return obs.Trim()
    End Function

    ''' <summary>
    ''' Each call appends one installment and rebuilds the billing section from all installments
    ''' added so far on this instance.
    ''' </summary>
    Public Sub AdicionarParcela(numeroParcela As String, dataVencimento As Date,
                                valorParcela As Decimal, valorFatura As Decimal, numeroFatura As String,
                                valorDesconto As Decimal, enviarVDesc As Boolean)
        ' An existing cobr is reused, but its dup array is overwritten from the private list.
        ' Installments that did not come from this method are therefore lost.
        Dim cobranca = InformacoesNfe.cobr
        If cobranca Is Nothing Then cobranca = New DadosCobrancaNFe()
        If _listaDuplicatas Is Nothing Then _listaDuplicatas = New List(Of DuplicatasCobrancaNFe)()

        Dim cultureInfo = New System.Globalization.CultureInfo("en-US", False)
        cultureInfo.NumberFormat.NumberGroupSeparator = ""

        Dim duplicata As New DuplicatasCobrancaNFe
        duplicata.dVenc = dataVencimento.ToString("yyyy-MM-dd")
        duplicata.nDup = numeroParcela
        ' The installment amount uses the same culture tweak as the totals, so 150 becomes
        ' "150.00".
        duplicata.vDup = valorParcela.ToString("N", cultureInfo)
        _listaDuplicatas.Add(duplicata)

        cobranca.dup = _listaDuplicatas.ToArray
        ' The invoice is rebuilt on every call, so the invoice values from the last call win. With
        ' valorFatura 100 and valorDesconto 10, vOrig is "100.00" and vLiq is "90.00".
        cobranca.fat = New FaturaCobrancaNFe
        cobranca.fat.vLiq = (valorFatura - valorDesconto).ToString("N", cultureInfo)
        cobranca.fat.vOrig = valorFatura.ToString("N", cultureInfo)
        cobranca.fat.nFat = numeroFatura
        ' The discount is always subtracted in vLiq, but it is written as vDesc only when
        ' enviarVDesc is True.
        If enviarVDesc Then
            cobranca.fat.vDesc = valorDesconto.ToString("N", cultureInfo)
        End If

        ' Needed because a newly created billing section is only a local variable until it is
        ' stored here.
        InformacoesNfe.cobr = cobranca
    End Sub

    <System.Xml.Serialization.XmlElementAttribute("infNFeSupl")> _
    Public Property InformacoesSup() As InformacoesSuplementaresNota

    ''' <summary>
    ''' Fills the technical-responsible section and replaces any earlier one. The access key is
    ''' taken as an argument and is not read from the note.
    ''' </summary>
    Public Function InformacoesResponsavelTecnico(cnpj As String, contato As String, email As String, fone As String, idCsrt As String, csrt As String, chaveNotaFiscal As String) As NotaFiscalEletronica
        Dim RespTec As New InformacoesResponsavelTecnico()
        Dim objetoRegex = New Regex("[^0-9]", RegexOptions.Compiled)

        ' CNPJ and phone keep only their digits, while contact and e-mail are stored as given.
        RespTec.CNPJ = objetoRegex.Replace(cnpj, "")
        RespTec.xContato = contato
        RespTec.email = email
        RespTec.fone = objetoRegex.Replace(fone, "")
        ' In VB a Nothing string compares equal to "", so both Nothing and an empty csrt skip
        ' the hash and leave idCSRT unset.
        If csrt <> "" Then
            ' The hash input is the CSRT followed by the key's digits. Each is encoded as ASCII,
            ' where any non-ASCII character becomes '?', and then hashed with SHA-1.
            Dim chaveNfe As String = objetoRegex.Replace(chaveNotaFiscal, "")
            Dim strHASH As String = csrt & chaveNfe 'CSRT + CHAVE DE ACESSO DA NFE/NFCE
            Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(strHASH)
            bytes = sha1.ComputeHash(bytes) 'Gera o HASH(SHA-1) no byte 
            ' idCSRT is set only together with the hash, so neither element appears without a
            ' CSRT.
            RespTec.idCSRT = idCsrt
            ' The layout takes the 20-byte SHA-1 digest in Base64, 28 characters.
            RespTec.hashCSRT = Convert.ToBase64String(bytes)
        End If
        ' Stored even when no CSRT was given, in which case only the contact data is present.
        InformacoesNfe.infRespTec = RespTec

        Return Me
    End Function
End Class
