' Checks an NF-e information object against the rules for a consumer invoice of model 65, adding a
' title and a solution message to a ResultadoDaValidacao for each rule broken. Valida is the only
' public entry point. It checks the header, recipient and dates, then walks the items. For each
' item it passes the ICMS group to ValidarICMS, which hands Simples Nacional groups to
' ValidarICMSSimplesNacional, and passes the CFOP to ValidarCFOP. It adds up item values along the
' way and finally compares the sums with the ICMSTot totals. The ICMS sums live in instance fields
' that the validators fill and Valida resets, so two Valida calls running at once on one instance
' would mix their sums.
Option Explicit On
Option Infer Off

Imports Galnerel.NFe.Core
Imports Galnerel.NFe.Servicos
Imports System.Math

Namespace Servicos.NFCe


    Public Class RegrasNFCe
        ''' <summary>
        ''' Culture used by ToDecimal and ValidarICMSSimplesNacional, so that decimal strings are
        ''' read with a period as the decimal point whatever the machine's own culture is.
        ''' </summary>
        Private formatProvider As System.Globalization.CultureInfo
        ''' <summary>
        ''' Running ICMS sums filled by ValidarICMS and ValidarICMSSimplesNacional. Valida resets
        ''' both, so each call sums only its own invoice.
        ''' </summary>
        Private _totalvBC As Decimal = 0
        Private _totalvICMS As Decimal = 0


        Public Sub New()
            ' The False argument ignores any user overrides of en-US on the machine. The instance
            ' is a new, writable culture, which is what lets the next line clear the group
            ' separator; a cached culture from GetCultureInfo is read-only.
            formatProvider = New System.Globalization.CultureInfo("en-US", False)
            formatProvider.NumberFormat.NumberGroupSeparator = String.Empty
        End Sub

        ''' <summary>
        ''' Adds messages to resultado and returns that same object. It counts the messages already
        ''' present, so ErroDeRegras is set only when this call added one, and it is never set back
        ''' to False. The contingencia flag chooses which tpEmis and which dhCont/xJust rules apply.
        ''' </summary>
        Public Function Valida(ByVal infNfe As Core.InformacoesNFe, ByRef resultado As ResultadoDaValidacao, ByVal contingencia As Boolean) As ResultadoDaValidacao
            Dim numeroDeErros As Integer = resultado.MensagensDeErro.ErrosESolucoes.Count
            ' Reset before the item loop so the vBC and vICMS sums cover only this invoice.
            _totalvBC = 0
            _totalvICMS = 0

            ' The header checks are independent and all of them run, so one invoice can collect
            ' many messages rather than stopping at the first.
            If infNfe.ide.mod <> ModeloDocumento.NFCe Then
                resultado.MensagensDeErro.Add("ide.mod diferente de 65.", "NFCe precisa ser do modelo 65. Modelo informado:" & CType(infNfe.ide.mod, Integer))
            End If

            If infNfe.ide.idDest <> Core.TNFeInfNFeIdeIdDest.OperacaoInterna Then
                resultado.MensagensDeErro.Add("idDest diferente de 1.", "Tag idDest precisa conter valor 1 (Operação interna)")
            End If

            If infNfe.ide.tpImp <> Core.FormatoImpressaoDanfe.DanfeNFCe AndAlso infNfe.ide.tpImp <> Core.FormatoImpressaoDanfe.DanfeNFCeEletronico Then
                resultado.MensagensDeErro.Add("tpImp diferente de 4 ou 5.", "Tipo do Danfe deve ser 4 (Danfe NFCe) ou 5 (Danfe NFCe em Mensagem eletrônica).")
            End If

            ' When tpEmis does not match the requested mode, only the tpEmis message is added,
            ' because dhCont and xJust are checked only when tpEmis matches. Example: contingencia
            ' True with tpEmis 1 gives one message here, but the dhCont date parse further down
            ' still runs.
            If contingencia Then
                If infNfe.ide.tpEmis <> FormaEmissaoNFe.ContingenciaOfflineNFCe Then
                    resultado.MensagensDeErro.Add("tpEmis diferente de 9.", "A validação solicitada foi do tipo Contingência, então o tipo de emissão deve ser 9.")
                End If
                If infNfe.ide.tpEmis = FormaEmissaoNFe.ContingenciaOfflineNFCe Then
                    If String.IsNullOrEmpty(infNfe.ide.dhCont) Then
                        resultado.MensagensDeErro.Add("dhCont não informado para emissão em contingência.", "Data e hora da entrada em contingência deve ser informada.")
                    End If
                    If String.IsNullOrEmpty(infNfe.ide.xJust) Then
                        resultado.MensagensDeErro.Add("xJust não informado para emissão em contingência.", "Justificativa de contingência deve ser informada.")
                    End If
                End If
            Else
                ' Mirror of the contingency branch: a normal emission must leave both dhCont and
                ' xJust empty.
                If infNfe.ide.tpEmis <> FormaEmissaoNFe.Normal Then
                    resultado.MensagensDeErro.Add("tpEmis diferente de 1.", "A validação solicitada foi do tipo Normal, então o tipo de emissão deve ser 1.")
                End If
                If infNfe.ide.tpEmis = FormaEmissaoNFe.Normal Then
                    If Not String.IsNullOrEmpty(infNfe.ide.dhCont) Then
                        resultado.MensagensDeErro.Add("dhCont informado para emissão normal.", "Data e hora da entrada em contingência não pode ser informada para emissão normal (tpEmis = 1).")
                    End If
                    If Not String.IsNullOrEmpty(infNfe.ide.xJust) Then
                        resultado.MensagensDeErro.Add("xJust informado para emissão normal.", "Justificativa de contingência não pode ser informada para emissão normal (tpEmis = 1).")
                    End If
                End If
            End If

            If infNfe.ide.indFinal <> Core.TNFeInfNFeIdeIndFinal.ConsumidorFinal Then
                resultado.MensagensDeErro.Add("indFinal diferente de 1.", "NFCe deve ser emitida para consumidor final. Logo, o campo indFinal deve conter o valor 1")
            End If


            If infNfe.ide.indPres <> Core.TNFeInfNFeIdeIndPres.Presencial Then
                resultado.MensagensDeErro.Add("indPres diferente de 1.", "A emissão deve ser do tipo presencial. O campo indPres deve conter o valor 1")
            End If

            ' The recipient is optional. When present, the length is checked first, so the
            ' check-digit routines run only on a document of the right length.
            If infNfe.dest IsNot Nothing Then
                ' ItemElementName tells whether Item holds a CNPJ or a CPF. Any other kind gets no
                ' document check here.
                If infNfe.dest.ItemElementName = Core.TipoPessoa.CNPJ Then
                    If infNfe.dest.Item.Length <> 14 Then
                        resultado.MensagensDeErro.Add("dest CNPJ inválido.", "O campo CNPJ do destinatário deve conter 14 caracteres.")
                    ElseIf Not ValidarCNPJ(infNfe.dest.Item) Then
                        resultado.MensagensDeErro.Add("dest CNPJ inválido.", "O campo CNPJ do destinatário é inválido.")
                    End If
                End If
                If infNfe.dest.ItemElementName = Core.TipoPessoa.CPF Then
                    If infNfe.dest.Item.Length <> 11 Then
                        resultado.MensagensDeErro.Add("dest CPF inválido.", "O campo CPF do destinatário deve conter 11 caracteres.")
                    ElseIf Not ValidarCPF(infNfe.dest.Item) Then
                        resultado.MensagensDeErro.Add("dest CPF inválido.", "O campo CPF do destinatário é inválido.")
                    End If
                End If
                ' Any non-Nothing IE or ISUF is flagged, even an empty string.
                If infNfe.dest.IE IsNot Nothing Then
                    resultado.MensagensDeErro.Add("dest IE informado.", "Inscrição Estadual não deve ser informada na emissão de NFCe.")
                End If
                If infNfe.dest.ISUF IsNot Nothing Then
                    resultado.MensagensDeErro.Add("dest ISUF informado.", "Inscrição Suframa não deve ser informada na emissão de NFCe.")
                End If
            End If

            Dim dtEmissao, dtContingencia As DateTime
            Dim strDhEmi As String = String.Empty
            Dim strDhCont As String = String.Empty

            ' The value is parsed with its UTC offset (yyyy-MM-ddTHH:mm:sszzz) and turned into
            ' local time. A value of 19 characters or fewer leaves strDhEmi empty, and the
            ' parse below fails.
            If Not String.IsNullOrWhiteSpace(infNfe.ide.dhEmi) AndAlso infNfe.ide.dhEmi.Length > 19 Then
                strDhEmi = infNfe.ide.dhEmi
            End If
            If Not String.IsNullOrWhiteSpace(infNfe.ide.dhCont) AndAlso infNfe.ide.dhCont.Length > 19 Then
                strDhCont = infNfe.ide.dhCont
            End If

            ' Both checks use the local clock. Example with now at 10:00:00: a dhEmi of 09:55:30
            ' is 4.5 minutes old and passes; 09:55:00 is exactly 5 minutes and is flagged;
            ' 10:00:01 is in the future and is flagged.
            If Not DateTime.TryParseExact(strDhEmi, "yyyy-MM-ddTHH:mm:sszzz", Nothing, Globalization.DateTimeStyles.None, dtEmissao) Then
                resultado.MensagensDeErro.Add("dhEmi inválida.", "A data de emissão deve ser informada no formato correto.")
            Else
                If (DateTime.Now - dtEmissao).TotalMinutes >= 5 Then
                    resultado.MensagensDeErro.Add("dhEmi maior que 5 minutos em relação a data atual.", "A data de emissão deve estar com diferença de menos de 5 minutos em relação a data atual.")
                End If
                If (dtEmissao - DateTime.Now).TotalSeconds > 0 Then
                    resultado.MensagensDeErro.Add("dhEmi maior que a data atual.", "A data de emissão deve ser inferior (tolerância de 5 minutos) à data atual.")
                End If
            End If

            If contingencia Then
                ' Runs only when contingencia is True, whatever tpEmis holds. If dhEmi failed to
                ' parse, dtEmissao holds DateTime.MinValue, so any dhCont that parses compares
                ' greater and this message is added as well.
                If Not DateTime.TryParseExact(strDhCont, "yyyy-MM-ddTHH:mm:sszzz", Nothing, Globalization.DateTimeStyles.None, dtContingencia) Then
                    resultado.MensagensDeErro.Add("dhCont inválida.", "A data de entrada em contingência deve ser informada no formato correto.")
                Else
                    ' A dhCont equal to dhEmi is accepted; only a later one is flagged.
                    If DateTime.Compare(dtContingencia, dtEmissao) > 0 Then
                        resultado.MensagensDeErro.Add("dhCont maior que data de emissão.", "A data de entrada em contingência deve ser menor ou igual a data de emissão (dhEmi).")
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(infNfe.ide.dhSaiEnt) Then
                resultado.MensagensDeErro.Add("dhSaiEnt não pode ser informado.", "A data de entrada/saída não deve ser informada na NFCe.")
            End If

            If infNfe.ide.tpNF <> TipoDocumentoFiscal.Saida Then
                resultado.MensagensDeErro.Add("tpNF diferente de 1.", "A operação da NFCe deve ser igual a 1 (Saída).")
            End If

            If infNfe.ide.NFref IsNot Nothing Then
                resultado.MensagensDeErro.Add("NFref existente.", "NFC-e não pode referenciar outro documento fiscal.")
            End If

            If infNfe.ide.finNFe <> Core.FinalidadeNFe.NFeNormal Then
                resultado.MensagensDeErro.Add("finNFe diferente de 1.", "A finalidade da NFC-e deve ser igual a 1 (Normal).")
            End If

            If infNfe.ide.procEmi <> TNFeInfNFeIdeProcEmi.Item0 Then
                resultado.MensagensDeErro.Add("procEmi diferente de 0.", "Processo de emissão deve ser igual a 0 (Emissão com aplicativo do contribuinte).")
            End If

            ' A 1-based position in the det list, used in every item message.
            Dim numeroDoItem As Integer = 0
            Dim totalvProd, totalvDesc, totalvFrete, totalvSeg, totalvCOFINS, totalvPIS, totalvOutros As Decimal
            totalvProd = 0
            totalvDesc = 0
            totalvFrete = 0
            totalvSeg = 0
            totalvCOFINS = 0
            totalvPIS = 0
            totalvOutros = 0

            ' For each item this checks its tax groups, adds to the PIS and COFINS sums, checks
            ' the CFOP and checks the product value. It also accumulates the freight, insurance,
            ' other and product sums that are compared with ICMSTot after the loop.
            For Each det As DetalhesProdutosNFe In infNfe.det
                numeroDoItem += 1
                ' Holds the last ICMS group found in the item. It stays Nothing when the item has
                ' none, and then ValidarCFOP is skipped.
                Dim impostoIcms As ImpostoItemsICMS = Nothing
                For Each impostoItem As Object In det.imposto.Items
                    Dim tipoImposto As Type = impostoItem.GetType()

                    If tipoImposto Is GetType(ImpostoItemIPI) Then
                        resultado.MensagensDeErro.Add("NFC-e com grupo do IPI para item número " & numeroDoItem.ToString(), "NFC-e não pode ter tributação de IPI.")
                    End If

                    If tipoImposto Is GetType(ImpostoItemII) Then
                        resultado.MensagensDeErro.Add("NFC-e com grupo do II para item número " & numeroDoItem.ToString(), "NFC-e não pode ter tributação de II.")
                    End If

                    If tipoImposto Is GetType(ImpostoItemISSQN) Then
                        ' A blank emitter IM is reported once for each item that carries ISSQN, so
                        ' several ISSQN items repeat the message.
                        If String.IsNullOrWhiteSpace(infNfe.emit.IM) Then
                            resultado.MensagensDeErro.Add("Operação com tributação de ISSQN sem informar a Inscrição Municipal para item número " & numeroDoItem.ToString(), "Inscrição Municipal do emitente deve ser informada ao especificar tributação de ISSQN.")
                        End If
                    End If

                    If tipoImposto Is GetType(ImpostoItemsICMS) Then
                        ' An exception inside ValidarICMS ends that item's ICMS checks with a
                        ' message. impostoIcms is already assigned at that point, so ValidarCFOP
                        ' still runs for the item.
                        Try
                            impostoIcms = CType(impostoItem, ImpostoItemsICMS)
                            ValidarICMS(det.prod, impostoIcms, numeroDoItem, resultado)
                        Catch ex As Exception
                            resultado.MensagensDeErro.Add("ICMS inválido para item número " & numeroDoItem.ToString(), "Os valores vBC, pICMS e vICMS do ICMS devem ser informados no formato correto.")
                        End Try
                    End If
                Next

                ' These groups are checked directly on imposto, outside the Items loop, because
                ' they are separate properties.
                If det.imposto.PISST IsNot Nothing Then
                    resultado.MensagensDeErro.Add("NFC-e com grupo do PIS-ST para item número " & numeroDoItem.ToString(), "NFC-e não pode ter tributação de PIS-ST.")
                End If
                If det.imposto.COFINSST IsNot Nothing Then
                    resultado.MensagensDeErro.Add("NFC-e com grupo do COFINS-ST para item número " & numeroDoItem.ToString(), "NFC-e não pode ter tributação de COFINS-ST.")
                End If
                If det.imposto.ICMSPart IsNot Nothing Then
                    resultado.MensagensDeErro.Add("NFC-e com Partilha de ICMS entre UF item número " & numeroDoItem.ToString(), "NFC-e não pode ter partilha de ICMS.")
                End If

                ' Only these three PIS group types add to totalvPIS; any other group type adds
                ' nothing, so the expected vPIS total counts only these. Each value is rounded to
                ' 2 places by ToDecimal before it is added.
                If det.imposto.PIS IsNot Nothing Then
                    Dim tipoImposto As Type = det.imposto.PIS.Item.GetType()
                    If tipoImposto Is GetType(ImpostoPISTributadoAliquota) Then
                        totalvPIS += ToDecimal(DirectCast(det.imposto.PIS.Item, ImpostoPISTributadoAliquota).vPIS, 2)

                    ElseIf tipoImposto Is GetType(ImpostoPISOutros) Then
                        totalvPIS += ToDecimal(DirectCast(det.imposto.PIS.Item, ImpostoPISOutros).vPIS, 2)

                    ElseIf tipoImposto Is GetType(ImpostoPISTributadoQuantidade) Then
                        totalvPIS += ToDecimal(DirectCast(det.imposto.PIS.Item, ImpostoPISTributadoQuantidade).vPIS, 2)
                    End If
                End If

                ' Same rule as PIS: only the three COFINS group types below add to totalvCOFINS.
                If det.imposto.COFINS IsNot Nothing Then
                    Dim tipoImposto As Type = det.imposto.COFINS.Item.GetType()
                    If tipoImposto Is GetType(ImpostoCofinsTributadoAliquota) Then
                        totalvCOFINS += ToDecimal(DirectCast(det.imposto.COFINS.Item, ImpostoCofinsTributadoAliquota).vCOFINS, 2)

                    ElseIf tipoImposto Is GetType(ImpostoCofinsOutros) Then
                        totalvCOFINS += ToDecimal(DirectCast(det.imposto.COFINS.Item, ImpostoCofinsOutros).vCOFINS, 2)

                    ElseIf tipoImposto Is GetType(Core.ImpostoCofinsTributadoQuantidade) Then
                        totalvCOFINS += ToDecimal(DirectCast(det.imposto.COFINS.Item, ImpostoCofinsTributadoQuantidade).vCOFINS, 2)
                    End If
                End If

                ' An item without an ICMS group (ISSQN only) has no CFOP rule here.
                If impostoIcms IsNot Nothing Then ValidarCFOP(det.prod.CFOP, impostoIcms, numeroDoItem, resultado)

                ' qCom is rounded to 4 places and vUnCom to 10, then their product is rounded to 2
                ' away from zero. Example: qCom 3 and vUnCom 1.3333333333 give 3.9999999999, which
                ' rounds to 4.00 and matches a vProd of 4.00; a vProd of 3.99 would be flagged.
                Dim qCom As Decimal = ToDecimal(det.prod.qCom, 4)
                Dim vUnCom As Decimal = ToDecimal(det.prod.vUnCom, 10)
                Dim vProd As Decimal = ToDecimal(det.prod.vProd)
                Dim vDesc As Decimal = ToDecimal(det.prod.vDesc)
                Dim vFrete As Decimal = ToDecimal(det.prod.vFrete)
                Dim vSeg As Decimal = ToDecimal(det.prod.vSeg)
                Dim vOutro As Decimal = ToDecimal(det.prod.vOutro)
                If Round(qCom * vUnCom, 2, MidpointRounding.AwayFromZero) <> vProd Then
                    resultado.MensagensDeErro.Add("Erro na tag <det nItem=""" & numeroDoItem & """><prod><vProd>: O total de produtos não confere.", "A quantidade comercializada (qCom) vezes o valor unitário (vUnCom) deve ser igual ao total do item (vProd).")
                End If
                ' Only items included in the total add their net value (vProd minus vDesc) and
                ' their discount. Freight, insurance and other values are added for every item,
                ' whatever its indTot.
                If det.prod.indTot = ProdutoIncluiNoValorTotal.InclusoNoValorTotalNFe Then
                    totalvProd += vProd - vDesc
                    totalvDesc += vDesc
                End If
                totalvFrete += vFrete
                totalvSeg += vSeg
                totalvOutros += vOutro
            Next

            ' A parse exception anywhere in this block ends the remaining total comparisons
            ' with one message. The transport, payment and purchase checks below still run.
            Try
                ' Missing total tags read as 0 through ToDecimal; a malformed one throws into the
                ' Catch below.
                Dim vNF As Decimal = ToDecimal(infNfe.total.ICMSTot.vNF)
                Dim vFrete As Decimal = ToDecimal(infNfe.total.ICMSTot.vFrete)
                Dim vSeg As Decimal = ToDecimal(infNfe.total.ICMSTot.vSeg)
                Dim vDesc As Decimal = ToDecimal(infNfe.total.ICMSTot.vDesc)

                If vFrete <> totalvFrete Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vFrete>: O total do Frete não confere.", "O total do frete (vFrete) deve ser igual a soma do valor de frete dos item.")
                End If
                If vSeg <> totalvSeg Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vSeg>: O total do Seguro não confere.", "O total do Seguro (vSeg) deve ser igual a soma do valor do seguro dos item.")
                End If
                If vDesc <> totalvDesc Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vDesc>: O total do Desconto não confere.", "O total do Desconto (vDesc) deve ser igual a soma do valor do desconto dos item.")
                End If

                ' _totalvBC and _totalvICMS were filled by the ICMS validators during the item
                ' loop. These comparisons are exact, with none of the 0.01 tolerance used for each
                ' item's vICMS.
                If _totalvBC <> ToDecimal(infNfe.total.ICMSTot.vBC) Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vBC>: O total da base de cálculo ICMS não confere.", "O total da base de cálculo ICMS (vBC) deve ser igual a soma da base de cálculo de todo ICMS na NFCe (Exceto ICMS com CST 51).")
                End If

                If _totalvICMS <> ToDecimal(infNfe.total.ICMSTot.vICMS) Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vICMS>: O total do ICMS não confere.", "O total do ICMS (vICMS) deve ser igual a soma do ICMS dos itens.")
                End If

                If totalvOutros <> ToDecimal(infNfe.total.ICMSTot.vOutro) Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vOutro>: O total do vOutro não confere.", "O total do vOutro deve ser igual a soma do vOutro dos itens.")
                End If

                If totalvPIS <> ToDecimal(infNfe.total.ICMSTot.vPIS) Then
                    resultado.MensagensDeErro.Add("Total do PIS difere do somatório dos itens sujeitos ao ICMS.", "O vPIS em totais deve ser igual a soma do valor de PIS de todos os itens.")
                End If

                If totalvCOFINS <> ToDecimal(infNfe.total.ICMSTot.vCOFINS) Then
                    resultado.MensagensDeErro.Add("Total do COFINS difere do somatório dos itens sujeitos ao ICMS.", "O vCOFINS em totais deve ser igual a soma do valor de COFINS de todos os itens.")
                End If

                ' totalvProd already has the discounts taken off, so no separate subtraction is
                ' needed. Example: one included item with vProd 10.00, vDesc 1.00 and vFrete 0.50
                ' and no other values expects a vNF of 9.50.
                Dim totalNFCe As Decimal = totalvProd + totalvFrete + totalvSeg + totalvOutros
                If vNF <> totalNFCe Then
                    resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot><vNF>: O total cobrado não confere.", "O total da NFCe (vNF) deve ser igual a soma do total de cada item (vProd) menos o total de desconto (vDesc) mais ST, mais Frete, mais Seguro, mais Outros.")
                End If
            Catch ex As Exception
                resultado.MensagensDeErro.Add("Erro na tag <total><ICMSTot>: valor inválido.", "Os valores dos totais devem ser informados no formato correto.")
            End Try

            ' Transport must be the "no freight" mode, with no carrier and no transport retention
            ' groups.
            If infNfe.transp.modFrete <> ModalidadeFrete.SemFrete Then
                resultado.MensagensDeErro.Add("Erro na tag <transp><modFrete>: A NFCe não deve ter cobrança de frete.", "O valor da tag modFrete deve ser 9.")
            End If
            If infNfe.transp.transporta IsNot Nothing Then
                resultado.MensagensDeErro.Add("NFC-e com dados do Transportador.", "A NFCe não deve conter o grupo transporta.")
            End If
            If infNfe.transp.retTransp IsNot Nothing Then
                resultado.MensagensDeErro.Add("NFC-e com dados de Retenção do ICMS no Transporte.", "A NFCe não deve conter o grupo retTransp.")
            End If
            If infNfe.cobr IsNot Nothing Then
                resultado.MensagensDeErro.Add("NFC-e com dados de Cobrança.", "A NFCe não deve conter o grupo cobr.")
            End If
            ' The payment group is the one group here that must be present; cobr and compra must
            ' be absent.
            If infNfe.pag Is Nothing Then
                resultado.MensagensDeErro.Add("NFC-e deve possuir o grupo de Formas de Pagamento.", "A NFCe deve conter o grupo pag.")
            End If
            If infNfe.compra IsNot Nothing Then
                resultado.MensagensDeErro.Add("NFC-e com dados de compras (Empenho, Pedido, Contrato).", "A NFCe não deve conter o grupo compra.")
            End If

            ' Compares against the count taken on entry, so messages that were in resultado before
            ' this call do not set the flag.
            If resultado.MensagensDeErro.ErrosESolucoes.Count > numeroDeErros Then resultado.ErroDeRegras = True

            Return resultado
        End Function

        ''' <summary>
        ''' Only the SN102, SN500 and SN900 types are accepted; the other Simples Nacional types
        ''' that ValidarICMS sends here (SN101, SN201, SN202) get the CSOSN message. Only SN900 adds
        ''' to _totalvICMS, and no Simples Nacional group adds to _totalvBC. A malformed SN900 vICMS
        ''' throws, and Valida's Catch turns that into the item's ICMS message.
        ''' </summary>
        Private Sub ValidarICMSSimplesNacional(ByVal prod As DadosProdutosServicos, ByVal impostoIcms As ImpostoItemsICMS, ByVal nItem As Integer, ByRef resultado As ResultadoDaValidacao)
            If impostoIcms.Item.GetType() IsNot GetType(TNFeInfNFeDetImpostoICMSICMSSN102) _
                AndAlso impostoIcms.Item.GetType() IsNot GetType(TNFeInfNFeDetImpostoICMSICMSSN500) _
                AndAlso impostoIcms.Item.GetType() IsNot GetType(TNFeInfNFeDetImpostoICMSICMSSN900) Then
                resultado.MensagensDeErro.Add("Item com CSOSN indevido. Item: " & nItem & ".", "CSOSN válidas: 102, 103, 300, 400, 500 ou 900(a critério da UF).")
            End If

            If impostoIcms.Item.GetType() Is GetType(TNFeInfNFeDetImpostoICMSICMSSN900) Then
                'Somando o vICMS em vICMS do total da NFCe
                Dim vICMS As Decimal
                vICMS = Decimal.Parse(DirectCast(impostoIcms.Item, TNFeInfNFeDetImpostoICMSICMSSN900).vICMS, formatProvider)
                _totalvICMS += vICMS
            End If
        End Sub

        ''' <summary>
        ''' Dispatch order: Simples Nacional groups go to ValidarICMSSimplesNacional and return. CST
        ''' 51 is reported and returns without adding to any sum. A type outside icmsComCST is
        ''' reported and returns. Only the remaining groups are parsed, checked and summed.
        ''' </summary>
        Private Sub ValidarICMS(ByVal prod As DadosProdutosServicos, ByVal impostoIcms As ImpostoItemsICMS, ByVal nItem As Integer, ByRef resultado As ResultadoDaValidacao)
            ' A cached, read-only en-US culture that keeps its default comma group separator,
            ' unlike the formatProvider field.
            Dim provider As IFormatProvider = System.Globalization.CultureInfo.GetCultureInfo("en-US")
            Dim icmsComCST As New List(Of Type) From {GetType(TNFeInfNFeDetImpostoICMSICMS00), GetType(TNFeInfNFeDetImpostoICMSICMS20), GetType(TNFeInfNFeDetImpostoICMSICMS40), GetType(TNFeInfNFeDetImpostoICMSICMS60), GetType(TNFeInfNFeDetImpostoICMSICMS90)}

            Dim simplesNacional As New List(Of Type) From {GetType(TNFeInfNFeDetImpostoICMSICMSSN101), GetType(TNFeInfNFeDetImpostoICMSICMSSN102), GetType(TNFeInfNFeDetImpostoICMSICMSSN201), GetType(TNFeInfNFeDetImpostoICMSICMSSN202), GetType(TNFeInfNFeDetImpostoICMSICMSSN500), GetType(TNFeInfNFeDetImpostoICMSICMSSN900)}
            If simplesNacional.Contains(impostoIcms.Item.GetType()) Then
                ValidarICMSSimplesNacional(prod, impostoIcms, nItem, resultado)
                Return
            End If

            If impostoIcms.Item.GetType() Is GetType(TNFeInfNFeDetImpostoICMSICMS51) Then
                'Nfc-e não pode ter CST 51 (Diferido), então não precisa somar
                resultado.MensagensDeErro.Add("NFC-e com CST 51-Diferimento. Item: " & nItem & ".", "CST 51 não é válida para NFCe.")
                Return
            End If

            If Not icmsComCST.Contains(impostoIcms.Item.GetType()) Then
                resultado.MensagensDeErro.Add("NFC-e Sem grupo de ICMS válido. Item: " & nItem & ".", "Não foi encontrado um grupo de ICMS válido para NFCe. O grupo de tributação ICMS é obrigatório.")
                Return
            End If

            ' CST 50 inside an ICMS40 group is reported, but parsing and summing still go on for
            ' that item.
            If impostoIcms.Item.GetType() Is GetType(TNFeInfNFeDetImpostoICMSICMS40) AndAlso CType(impostoIcms.Item, TNFeInfNFeDetImpostoICMSICMS40).CST = TNFeInfNFeDetImpostoICMSICMS40CST.Item50 Then
                resultado.MensagensDeErro.Add("NFC-e com CST 50-Suspensão. Item: " & nItem & ".", "CST 50 não é válida para NFCe.")
            End If

            ' All three values are parsed before anything is summed, so a Nothing or malformed
            ' value throws to Valida's Catch and leaves both sums untouched for this item.
            Dim vBC As Decimal = Decimal.Parse(impostoIcms.Item.vBC, provider)
            ' pICMS is a percentage, and dividing by 100 turns it into a fraction.
            Dim pICMS As Decimal = Decimal.Parse(impostoIcms.Item.pICMS, provider) / 100
            Dim vICMS As Decimal = Decimal.Parse(impostoIcms.Item.vICMS, provider)

            _totalvBC += vBC
            ' Example: vBC 100.00 and pICMS 18.00 give 100.00 × 0.18 = 18.00.
            Dim vICMSCalculado As Decimal = Round(vBC * pICMS, 2, MidpointRounding.AwayFromZero)

            If impostoIcms.Item.GetType() Is GetType(TNFeInfNFeDetImpostoICMSICMS20) OrElse impostoIcms.Item.GetType() Is GetType(TNFeInfNFeDetImpostoICMSICMS70) Then
                ' A group that carries motDesICMS must also have a vICMS above zero.
                If impostoIcms.Item.motDesICMSSpecified AndAlso (vICMS = 0) Then
                    resultado.MensagensDeErro.Add("O valor do ICMS desonerado deve ser informado. Item número " & nItem & ".", "Ao informar o motDesICMS, o valor do ICMS (vICMS) deve ser maior que zero.")
                End If
            End If

            ' A difference of exactly 0.01 is tolerated. Example: a computed 18.00 accepts a vICMS
            ' of 18.01 but flags 18.02.
            If vICMS <> vICMSCalculado Then
                If Abs(vICMS - vICMSCalculado) > 0.01D Then
                    resultado.MensagensDeErro.Add("vICMS do item número " & nItem & " não confere.", "O valor de ICMS (vICMS) deve ser igual a alíquota (pICMS) aplicada sobre a base de cálculo (vBC).")
                End If
            End If

            ' An ICMS40 group still adds its vBC above but never adds its vICMS to the total.
            If impostoIcms.Item.GetType() IsNot GetType(TNFeInfNFeDetImpostoICMSICMS40) Then
                _totalvICMS += vICMS
            End If
        End Sub

        ''' <summary>
        ''' Checks the CFOP by group type: SN102 and SN900 use the normal-sale CFOP list, SN500 uses
        ''' the substitution list, and other Simples Nacional types get no CFOP check here. The CFOP
        ''' enum is converted to Integer for Contains, and these messages carry no item number.
        ''' </summary>
        Private Sub ValidarCFOPSimplesNacional(ByVal cfop As Core.CFOP, ByVal impostoIcms As Core.ImpostoItemsICMS, ByVal nItem As Integer, ByRef resultado As ResultadoDaValidacao)
            If impostoIcms.Item.GetType() Is GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN102) OrElse impostoIcms.Item.GetType() Is GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN900) Then
                Dim cfopsCST_00_20_40_41_90 As New List(Of Integer) From {5101, 5102, 5103, 5104, 5115}
                If Not cfopsCST_00_20_40_41_90.Contains(cfop) Then
                    resultado.MensagensDeErro.Add("CFOP não permitido para o CSOSN informado: " & CType(cfop, Integer), "CFOPs permitidas para CSOSN 102, 103, 300, 400, 900: 5101, 5102, 5103, 5104, 5115")
                End If
            End If
            If impostoIcms.Item.GetType() Is GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN500) Then
                Dim cfopsCST_60 As New List(Of Integer) From {5405, 5656, 5667}
                If Not cfopsCST_60.Contains(cfop) Then
                    resultado.MensagensDeErro.Add("CFOP não permitido para o CSOSN informado: " & CType(cfop, Integer), "CFOPs permitidas para CSOSN 500: 5405, 5656, 5667")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Simples Nacional groups go to ValidarCFOPSimplesNacional. Every other group must first
        ''' pass the general CFOP list and then the list for its CST.
        ''' </summary>
        Private Sub ValidarCFOP(ByVal cfop As Core.CFOP, ByVal impostoIcms As Core.ImpostoItemsICMS, ByVal nItem As Integer, ByRef resultado As ResultadoDaValidacao)
            Dim simplesNacional As New List(Of Type) From {GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN101), GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN102), GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN201), GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN202), GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN500), GetType(Core.TNFeInfNFeDetImpostoICMSICMSSN900)}
            If simplesNacional.Contains(impostoIcms.Item.GetType()) Then
                ValidarCFOPSimplesNacional(cfop, impostoIcms, nItem, resultado)
                Return
            End If

            Dim icmsComCST As New List(Of Type) From {GetType(Core.TNFeInfNFeDetImpostoICMSICMS00), GetType(Core.TNFeInfNFeDetImpostoICMSICMS20), GetType(Core.TNFeInfNFeDetImpostoICMSICMS40), GetType(Core.TNFeInfNFeDetImpostoICMSICMS90)}

            ' A CFOP outside the general list returns at once, so each item gets at most one CFOP
            ' message.
            Dim cfopsValidas As New List(Of Integer) From {5101, 5102, 5103, 5104, 5115, 5405, 5656, 5667}
            If Not cfopsValidas.Contains(cfop) Then
                resultado.MensagensDeErro.Add("CFOP inválida: " & CType(cfop, Integer), "CFOPs permitidas: 5101, 5102, 5103, 5104, 5115, 5405, 5656, 5667")
                Return
            End If
            ' ICMS60 is kept out of icmsComCST here because it has its own, substitution-only CFOP
            ' list.
            If impostoIcms.Item.GetType() = GetType(Core.TNFeInfNFeDetImpostoICMSICMS60) Then
                Dim cfopsCST_60 As New List(Of Integer) From {5405, 5656, 5667}
                If Not cfopsCST_60.Contains(cfop) Then
                    resultado.MensagensDeErro.Add("CFOP não permitido para o CST informado: " & CType(cfop, Integer), "CFOPs permitidas para CST 60: 5405, 5656, 5667")
                    Return
                End If
            Else
                ' The groups in icmsComCST must use a normal-sale CFOP. An ICMS40 with CST 50 is
                ' skipped because ValidarICMS already reports it, and groups outside the list,
                ' such as ICMS51, need only the general check above.
                Dim cfopsCST_00_20_40_41_90 As New List(Of Integer) From {5101, 5102, 5103, 5104, 5115}
                If icmsComCST.Contains(impostoIcms.Item.GetType()) Then
                    If Not (impostoIcms.Item.GetType() Is GetType(Core.TNFeInfNFeDetImpostoICMSICMS40) AndAlso CType(impostoIcms.Item, Core.TNFeInfNFeDetImpostoICMSICMS40).CST = TNFeInfNFeDetImpostoICMSICMS40CST.Item50) Then 'A CST 50 é validada nas funções acima
                        If Not cfopsCST_00_20_40_41_90.Contains(cfop) Then
                            resultado.MensagensDeErro.Add("CFOP não permitido para o CST informado: " & CType(cfop, Integer), "CFOPs permitidas para CST 00, 20, 40, 41, 90: 5101, 5102, 5103, 5104, 5115")
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' A null or empty value returns 0, so optional tags count as zero in the sums. Other
        ''' values are parsed with formatProvider and rounded away from zero, by default to 2
        ''' places. Example: "1.005" becomes 1.01. A malformed value throws.
        ''' </summary>
        Private Function ToDecimal(ByVal valor As String, Optional casasDecimais As Integer = 2) As Decimal
            If String.IsNullOrEmpty(valor) Then Return 0
            Return Decimal.Round(Decimal.Parse(valor, formatProvider), casasDecimais, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' Computes the two mod-11 check digits of a CNPJ: t1 weights the first 12 characters, and
        ''' t2 weights those 12 plus the computed first digit. Every one of the first 12 characters
        ''' must be a digit, or Integer.Parse throws.
        ''' </summary>
        Private Shared Function ValidarCNPJ(ByVal cnpj As String) As Boolean
            Dim t1 As Integer() = {5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
            Dim t2 As Integer() = {6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}

            If cnpj.Length <> 14 Then Return False

            Dim cnpj1 As String = cnpj.Substring(0, 12)
            Dim soma As Integer = 0
            For i As Integer = 0 To 11
                soma += Integer.Parse(cnpj1(i).ToString()) * t1(i)
            Next

            ' Example: a sum mod 11 of 4 gives 11 - 4 = 7, and a remainder of 0 or 1 gives 0. Each
            ' digit is therefore 0 to 9, and dig ends up exactly two characters long.
            Dim resto As Integer = (soma Mod 11)
            If resto < 2 Then
                resto = 0
            Else
                resto = 11 - resto
            End If

            Dim dig As String = resto.ToString()
            cnpj1 += dig

            soma = 0

            ' The second digit is computed over the first digit just calculated, not over the
            ' input's 13th character.
            For i As Integer = 0 To 12
                soma += Integer.Parse(cnpj1(i).ToString()) * t2(i)
            Next

            resto = (soma Mod 11)
            If resto < 2 Then
                resto = 0
            Else
                resto = 11 - resto
            End If

            dig += resto.ToString()

            ' Compares the input's last two characters with the computed pair.
            Return cnpj.EndsWith(dig)

        End Function

        ''' <summary>
        ''' Uses the same scheme as ValidarCNPJ for a CPF: weights 10 down to 2 over the first 9
        ''' digits, then 11 down to 2 over those 9 plus the computed first check digit.
        ''' </summary>
        Private Shared Function ValidarCPF(ByVal cpf As String) As Boolean
            Dim t1 As Integer() = {10, 9, 8, 7, 6, 5, 4, 3, 2}
            Dim t2 As Integer() = {11, 10, 9, 8, 7, 6, 5, 4, 3, 2}

            If cpf.Length <> 11 Then Return False

            Dim cpf1 As String = cpf.Substring(0, 9)

            Dim soma As Integer = 0
            For i As Integer = 0 To 8
                soma += Integer.Parse(cpf1(i).ToString()) * t1(i)
            Next

            Dim resto As Integer = (soma Mod 11)
            If resto < 2 Then
                resto = 0
            Else
                resto = 11 - resto
            End If

            Dim dig As String = resto.ToString()
            cpf1 += dig

            soma = 0
            ' The second pass covers 10 characters, the 9 input digits plus the computed first
            ' digit.
            For i As Integer = 0 To 9
                soma += Integer.Parse(cpf1(i).ToString()) * t2(i)
            Next

            resto = (soma Mod 11)
            If resto < 2 Then
                resto = 0
            Else
                resto = 11 - resto
            End If

            dig += resto.ToString()

            ' The result is True only when both of the last two characters match the computed
            ' check digits.
            Return cpf.EndsWith(dig)

        End Function

    End Class

End Namespace
