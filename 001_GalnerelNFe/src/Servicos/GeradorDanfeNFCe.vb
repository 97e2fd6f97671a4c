' Builds a narrow receipt-style PDF for an electronic consumer invoice from a processed note,
' using iTextSharp tables laid out one below another. The main GerarDanfe fills six single-page
' tables in a fixed order: issuer header, title, item grid, totals and payments, notes and access
' key, and consumer, QR code and authorization protocol. It then adds them to the document and
' closes it. A page event object receives a watermark text when the note is cancelled. Separate
' helpers assemble a consultation URL from the note's fields, hex-encoding some values and
' appending a SHA-1 hash computed over the same parameters plus a security code.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography
Imports Galnerel.NFe.NotaProcessada
Imports System.IO
Imports Galnerel.NFe.Core

Namespace Servicos

    Public Class GeradorDanfeNFCe

        Public Sub GerarDanfe(ByVal caminhoXmlNfce As String, ByVal salvarDanfeEm As String)

        End Sub

        ''' <summary>
        ''' Reads everything from notaProcessada.NFe and notaProcessada.protNFe, and writes the PDF
        ''' to the path in salvarDanfeEm. Each section is a PdfPTable filled cell by cell, and iText
        ''' places cells left to right and wraps them into rows by column count. Every row therefore
        ''' needs exactly as many cells, or colspans, as its table has columns. Sections are
        ''' visually separated by a 0.1-wide bottom border on their last cell rather than by
        ''' separate line objects.
        ''' </summary>
        Public Sub GerarDanfe(ByVal notaProcessada As NotaProcessada.NFeProcessada, ByVal salvarDanfeEm As String, ByVal codigoSeguranca As String, ByVal isCancelado As Boolean)

            Dim NFe As NotaFiscalEletronica
            Dim QrCodeUrl As New UrlConsultaNFCe

            NFe = notaProcessada.NFe

            ' The page is 80 by 297 points with zero margins; at 72 points per inch the width is
            ' about 28 mm. That is why every font below is only 2 to 3 points and all tables use
            ' 100% width.
            Dim Documento As New Document(New Rectangle(80, 297), 0, 0, 0, 0)
            ' FileMode.Create overwrites any existing file at the path. The writer writes into
            ' this stream, and Documento.Close at the end of the method finishes the PDF and
            ' closes the stream with it.
            Dim Writer As PdfWriter = PdfWriter.GetInstance(Documento, New FileStream(salvarDanfeEm, FileMode.Create))
            Dim Events As New DanfeEvents

            ' The watermark text is set only for cancelled notes; otherwise MarcaAgua keeps
            ' whatever default DanfeEvents gives it.
            If (isCancelado) Then
                Events.MarcaAgua = "CANCELADA"
            End If

            ' The event handler is attached before Open so that it is already in place when the
            ' first page starts.
            Writer.PageEvent = Events
            Documento.Open()

            ' The bold faces come from the font name, "Helvetica-Bold" or "Courier-Bold", not from
            ' the style argument, which stays NORMAL for every font.
            Dim fonteCabecalhoItens As Font = FontFactory.GetFont("Helvetica", 2.5F, Font.NORMAL, BaseColor.BLACK)
            Dim fonteDesconto = FontFactory.GetFont("Helvetica", 2, Font.NORMAL, BaseColor.BLACK)
            Dim fonteItens As Font = FontFactory.GetFont("Helvetica-Bold", 2.5F, Font.NORMAL, BaseColor.BLACK)
            Dim fonteCorpo As Font = FontFactory.GetFont("Courier", 3, Font.NORMAL, BaseColor.BLACK)
            Dim fontCodigoBarras As Font = FontFactory.GetFont("Courier", 2.9, Font.NORMAL, BaseColor.BLACK)
            Dim fonteCorpoBold As Font = FontFactory.GetFont("Courier-Bold", 3, Font.NORMAL, BaseColor.BLACK)

            Dim t0 As PdfPTable
            Dim t1 As PdfPTable
            Dim t2 As PdfPTable
            Dim t3 As PdfPTable
            Dim t4 As PdfPTable

            Dim celula As PdfPCell

            Dim frase As Phrase

            ' The two columns get 60% and 40% of the width. The name and address cells span both
            ' columns, while CNPJ and IE share one row.
            t0 = New PdfPTable(New Single() {60, 40})
            t0.WidthPercentage = 100

            celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.emit.xNome, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            celula.Colspan = 2
            t0.AddCell(celula)

            ' The CNPJ label is fixed text; the value printed is whatever emit.Item holds.
            celula = New PdfPCell(New Phrase(String.Format("CNPJ: {0}", NFe.InformacoesNfe.emit.Item), fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t0.AddCell(celula)

            celula = New PdfPCell(New Phrase(String.Format("IE: {0}", NFe.InformacoesNfe.emit.IE), fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t0.AddCell(celula)

            Dim xLgr As String
            ' Joins the issuer address into a single line. For example, "Rua A", "10", "Centro",
            ' "Cidade" and UF PR give "Rua A 10, Centro - Cidade - PR".
            xLgr = String.Format("{0} {1}, {2} - {3} - {4}", NFe.InformacoesNfe.emit.enderEmit.xLgr,
                                                            NFe.InformacoesNfe.emit.enderEmit.nro,
                                                            NFe.InformacoesNfe.emit.enderEmit.xBairro,
                                                            NFe.InformacoesNfe.emit.enderEmit.xMun,
                                                            NFe.InformacoesNfe.emit.enderEmit.UF)
            celula = New PdfPCell(New Phrase(xLgr, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            ' This bottom border is the rule line that closes the issuer header.
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            celula.Colspan = 2
            celula.PaddingBottom = 1
            t0.AddCell(celula)


            t1 = New PdfPTable(1)
            t1.WidthPercentage = 100

            celula = New PdfPCell(New Phrase("DANFE NFC-e - Documento Auxiliar da Nota Fiscal de Consumidor Eletrônica", fonteCorpoBold))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 1
            t1.AddCell(celula)

            celula = New PdfPCell(New Phrase("Não permite aproveitamento de crédito de ICMS", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            ' Only the second title cell has a bottom border, so the rule appears once, under the
            ' ICMS notice.
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.Padding = 0.5
            celula.PaddingBottom = 1
            celula.BorderWidth = 0.1
            t1.AddCell(celula)


            ' The relative widths add up to 11.3, so the description column receives 4.3/11.3, or
            ' about 38% of the 80-point width. The six header cells below form the first row of
            ' this grid.
            t2 = New PdfPTable(6)
            t2.WidthPercentage = 100
            t2.SetWidths(New Single() {1.3, 4.3, 1.5, 1, 1.6, 1.6})

            celula = New PdfPCell(New Phrase("Codigo", fonteCabecalhoItens))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t2.AddCell(celula)

            celula = New PdfPCell(New Phrase("Descricao", fonteCabecalhoItens))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t2.AddCell(celula)

            celula = New PdfPCell(New Phrase("Qtd", fonteCabecalhoItens))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t2.AddCell(celula)

            celula = New PdfPCell(New Phrase("Un", fonteCabecalhoItens))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t2.AddCell(celula)

            celula = New PdfPCell(New Phrase("Vl Unit", fonteCabecalhoItens))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t2.AddCell(celula)

            celula = New PdfPCell(New Phrase("Vl Total", fonteCabecalhoItens))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t2.AddCell(celula)

            Dim totalDesconto As Decimal = 0

            ' Each det entry adds exactly six cells, one row. Entries with a discount add a second
            ' six-cell row.
            For i As Integer = 0 To NFe.InformacoesNfe.det.Length - 1

                celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.det(i).prod.cProd, fonteItens))
                celula.HorizontalAlignment = Element.ALIGN_LEFT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t2.AddCell(celula)

                celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.det(i).prod.xProd, fonteItens))
                celula.HorizontalAlignment = Element.ALIGN_LEFT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t2.AddCell(celula)

                ' qCom is printed as the text it holds, without parsing or rounding.
                celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.det(i).prod.qCom, fonteItens))
                celula.HorizontalAlignment = Element.ALIGN_RIGHT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t2.AddCell(celula)

                celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.det(i).prod.uCom, fonteItens))
                celula.HorizontalAlignment = Element.ALIGN_LEFT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t2.AddCell(celula)

                ' vUnCom arrives with a dot as the decimal mark, so it is read with the invariant
                ' culture, whatever the machine's. AwayFromZero rounds 2.345 to 2.35, where the
                ' default banker's rounding would give 2.34.
                Dim vl_unit As Decimal = Decimal.Parse(NFe.InformacoesNfe.det(i).prod.vUnCom, Globalization.CultureInfo.InvariantCulture)
                ' The rounded Decimal is turned into text by an implicit conversion under the
                ' current culture. Under a comma culture, for example, 2.35 is printed as "2,35".
                celula = New PdfPCell(New Phrase(Decimal.Round(vl_unit, 2, MidpointRounding.AwayFromZero), fonteItens))
                celula.HorizontalAlignment = Element.ALIGN_RIGHT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t2.AddCell(celula)

                ' vProd is printed as stored and is not recomputed from quantity times the rounded
                ' unit price, so the two columns can disagree in the last cent.
                celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.det(i).prod.vProd, fonteItens))
                celula.HorizontalAlignment = Element.ALIGN_RIGHT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t2.AddCell(celula)

                ' Only items with a discount above zero get the extra row, so the grid stays
                ' compact for undiscounted sales.
                If NFe.InformacoesNfe.det(i).prod.vDesc > 0 Then

                    celula = New PdfPCell(New Phrase("Desconto sobre o item", fonteDesconto))
                    celula.HorizontalAlignment = Element.ALIGN_LEFT
                    celula.Border = PdfPCell.NO_BORDER
                    celula.Padding = 0.5
                    ' A colspan of 5 plus the single value cell below fills the six-column row,
                    ' which keeps later item rows aligned.
                    celula.Colspan = 5
                    t2.AddCell(celula)

                    Dim vDesc As Decimal
                    ' The discount is shown negated under the item, while totalDesconto below
                    ' accumulates the positive amount for the totals section.
                    vDesc = NFe.InformacoesNfe.det(i).prod.vDesc.Replace(".", ",") * -1
                    celula = New PdfPCell(New Phrase(vDesc.ToString("N2"), fonteDesconto))
                    celula.HorizontalAlignment = Element.ALIGN_RIGHT
                    celula.Border = PdfPCell.NO_BORDER
                    celula.Padding = 0.5
                    t2.AddCell(celula)

                    ' This sum drives the DESCONTO row in the totals table. If no item has a
                    ' discount it stays 0 and that row is omitted.
                    totalDesconto = totalDesconto + NFe.InformacoesNfe.det(i).prod.vDesc.Replace(".", ",")

                End If

            Next

            ' The label and value columns split the width 65/35. Every block below adds cells in
            ' pairs to keep rows aligned.
            t3 = New PdfPTable(New Single() {65, 35})
            t3.WidthPercentage = 100

            celula = New PdfPCell(New Phrase("Qtd. Total Itens", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.TOP_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t3.AddCell(celula)
            ' This counts item lines, not units sold. For example, three lines with quantity 2
            ' each print 3.
            Dim total As Integer = NFe.InformacoesNfe.det.Length
            celula = New PdfPCell(New Phrase(total.ToString, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Border = PdfPCell.TOP_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t3.AddCell(celula)

            If totalDesconto > 0 Then

                celula = New PdfPCell(New Phrase("DESCONTO", fonteCorpo))
                celula.HorizontalAlignment = Element.ALIGN_LEFT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t3.AddCell(celula)
                celula = New PdfPCell(New Phrase(totalDesconto.ToString("N2"), fonteCorpo))
                celula.HorizontalAlignment = Element.ALIGN_RIGHT
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t3.AddCell(celula)

            End If


            celula = New PdfPCell(New Phrase("Valor Total R$", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t3.AddCell(celula)
            ' The grand total is taken from ICMSTot.vNF as stored, not summed from the item rows.
            celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.total.ICMSTot.vNF, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t3.AddCell(celula)

            celula = New PdfPCell(New Phrase("FORMA PAGAMENTO", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            celula.PaddingTop = 1
            t3.AddCell(celula)
            celula = New PdfPCell(New Phrase("VALOR PAGO R$", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            celula.PaddingTop = 1
            t3.AddCell(celula)

            ' Without a pag collection only the two payment headers are printed, and no bottom
            ' rule closes the payment block.
            If NFe.InformacoesNfe.pag IsNot Nothing Then
                For Each item As TNFeInfNFePag In NFe.InformacoesNfe.pag

                    Dim Detalhes As TNFeInfNFePagDetPag() = item.detPag

                    ' tPag is printed through ToString, so the text shown is the member name or
                    ' value of that type rather than a readable description.
                    celula = New PdfPCell(New Phrase(item.tPag.ToString, fonteCorpo))
                    celula.HorizontalAlignment = Element.ALIGN_LEFT
                    celula.Padding = 0.5
                    ' Each pag entry is compared with the last one so that only the final payment
                    ' row carries the bottom border that closes the block. Equals keeps reference
                    ' equality unless the type overrides it.
                    If Not item.Equals(NFe.InformacoesNfe.pag.Last) Then
                        celula.Border = PdfPCell.NO_BORDER
                    Else
                        celula.Border = PdfPCell.BOTTOM_BORDER
                    End If
                    celula.BorderWidth = 0.1
                    t3.AddCell(celula)

                    celula = New PdfPCell(New Phrase(item.vPag, fonteCorpo))
                    celula.HorizontalAlignment = Element.ALIGN_RIGHT
                    celula.Padding = 0.5
                    If Not item.Equals(NFe.InformacoesNfe.pag.Last) Then
                        celula.Border = PdfPCell.NO_BORDER
                    Else
                        celula.Border = PdfPCell.BOTTOM_BORDER
                    End If
                    celula.BorderWidth = 0.1
                    t3.AddCell(celula)

                Next
            End If

            ' The legal notice uses the bold item font, and its value cell shares the same bottom
            ' rule, ending the totals section.
            celula = New PdfPCell(New Phrase("Informação dos tributos totais incidentes (Lei Federal 12.471/2012)", fonteItens))
            celula.HorizontalAlignment = Element.ALIGN_LEFT
            celula.Padding = 1
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            t3.AddCell(celula)
            celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.total.ICMSTot.vTotTrib, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_RIGHT
            celula.Padding = 1
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            t3.AddCell(celula)

            t4 = New PdfPTable(1)
            t4.WidthPercentage = 100

            Dim infCpl As String = ""

            If NFe.InformacoesNfe.infAdic IsNot Nothing AndAlso NFe.InformacoesNfe.infAdic.infCpl IsNot Nothing Then
                ' The tag text arrives with a literal "&#xD;" sequence, which is turned into a
                ' real line break.
                infCpl = NFe.InformacoesNfe.infAdic.infCpl.Replace("&#xD;", vbNewLine)
            End If

            ' A Paragraph is used so that line breaks produced from infCpl wrap inside the
            ' centered cell. When there is no infCpl, an empty bordered cell still draws the
            ' section rule.
            celula = New PdfPCell(New Paragraph(infCpl, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            celula.Padding = 0.5
            t4.AddCell(celula)

            ' Notes issued in the homologation environment get an extra line saying they have no
            ' fiscal value. Production notes skip it.
            If NFe.InformacoesNfe IsNot Nothing AndAlso NFe.InformacoesNfe.ide IsNot Nothing AndAlso NFe.InformacoesNfe.ide.tpAmb = TipoAmbiente.Homologacao Then

                celula = New PdfPCell(New Phrase("EMITIDA EM AMBIENTE DE HOMOLOGAÇÃO – SEM VALOR FISCAl", fonteCorpo))
                celula.HorizontalAlignment = Element.ALIGN_CENTER
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t4.AddCell(celula)

            End If

            ' DateTime.Parse uses the current culture, and when the text carries a UTC offset the
            ' result is converted to the machine's local time. The printed hour therefore follows
            ' the local clock.
            Dim dhEmi As DateTime = DateTime.Parse(NFe.InformacoesNfe.ide.dhEmi)
            ' In this custom format "/" and ":" are culture separators, so they print as the
            ' current culture's date and time separators, and HH gives a 24-hour clock.
            Dim dataEmissao As String = String.Format("NFC-e nº: {0} Série: {1} Emissão: {2:dd/MM/yyyy HH:mm:ss}",
                                                      NFe.InformacoesNfe.ide.nNF,
                                                      NFe.InformacoesNfe.ide.serie,
                                                      dhEmi)
            celula = New PdfPCell(New Phrase(dataEmissao, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t4.AddCell(celula)

            ' The consultation address printed comes from urlChave when InformacoesSup provides
            ' one. Otherwise a fixed address is chosen by the issuer's UF: PR gets one, and every
            ' other UF falls to the second.
            If notaProcessada.NFe.InformacoesSup IsNot Nothing AndAlso notaProcessada.NFe.InformacoesSup.urlChave IsNot Nothing Then
                celula = New PdfPCell(New Phrase("Consulte pela Chave de Acesso em " + notaProcessada.NFe.InformacoesSup.urlChave, fonteCorpo))
            Else
                If NFe.InformacoesNfe.emit.enderEmit.UF = SiglaUf.PR Then
                    celula = New PdfPCell(New Phrase("Consulte pela Chave de Acesso em https://www.fazenda.pr.gov.br", fonteCorpo))
                Else
                    celula = New PdfPCell(New Phrase("Consulte pela Chave de Acesso em https://www.sefaz.rs.gov.br/NFCE", fonteCorpo))
                End If
            End If

            ' Each branch above only creates the cell, and the shared formatting is applied here
            ' once.
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t4.AddCell(celula)

            celula = New PdfPCell(New Phrase("CHAVE DE ACESSO", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t4.AddCell(celula)

            ' Removing the "NFe" text from Id leaves the key digits, which are printed in the
            ' slightly smaller monospace font so that the long key fits on one line.
            celula = New PdfPCell(New Phrase(NFe.InformacoesNfe.Id.Replace("NFe", ""), fontCodigoBarras))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.3
            ' This second Border assignment replaces NO_BORDER from two lines above, so the key
            ' cell ends the section with a rule.
            celula.Border = PdfPCell.BOTTOM_BORDER
            celula.BorderWidth = 0.1
            t4.AddCell(celula)

            ' t5 holds the consumer block, the QR code and the protocol line in a single column.
            Dim t5 = New PdfPTable(1)
            t5.WidthPercentage = 100

            If NFe.InformacoesNfe.dest IsNot Nothing Then

                celula = New PdfPCell(New Phrase("CONSUMIDOR", fonteCorpo))
                celula.HorizontalAlignment = Element.ALIGN_CENTER
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t5.AddCell(celula)

                ' ItemElementName supplies the label in front of the document number, giving for
                ' example "CPF: <number> - <name>".
                Dim xnomeDest As String = String.Format("{0}: {1} - {2}", NFe.InformacoesNfe.dest.ItemElementName, NFe.InformacoesNfe.dest.Item, NFe.InformacoesNfe.dest.xNome)
                celula = New PdfPCell(New Phrase(xnomeDest, fonteCorpo))
                celula.HorizontalAlignment = Element.ALIGN_CENTER
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                t5.AddCell(celula)

                ' When the consumer has an address, that address cell carries the closing rule.
                ' When enderDest is absent, no rule is drawn under the consumer block.
                If NFe.InformacoesNfe.dest.enderDest IsNot Nothing Then
                    Dim xLogDest As String = String.Format("{0} {1}, {2} - {3}-{4}",
                                                           NFe.InformacoesNfe.dest.enderDest.xLgr,
                                                           NFe.InformacoesNfe.dest.enderDest.nro,
                                                           NFe.InformacoesNfe.dest.enderDest.xBairro,
                                                           NFe.InformacoesNfe.dest.enderDest.xMun,
                                                           NFe.InformacoesNfe.dest.enderDest.UF)

                    celula = New PdfPCell(New Phrase(xLogDest, fonteCorpo))
                    celula.HorizontalAlignment = Element.ALIGN_CENTER
                    celula.Border = PdfPCell.NO_BORDER
                    celula.Padding = 0.5
                    celula.Border = PdfPCell.BOTTOM_BORDER
                    celula.BorderWidth = 0.1
                    t5.AddCell(celula)

                End If

            Else

                ' Sales without a dest element print this single line, and it carries the rule
                ' that closes the block.
                celula = New PdfPCell(New Phrase("Consumidor não Informado", fonteCorpo))
                celula.HorizontalAlignment = Element.ALIGN_CENTER
                celula.Border = PdfPCell.NO_BORDER
                celula.Padding = 0.5
                celula.Border = PdfPCell.BOTTOM_BORDER
                celula.BorderWidth = 0.1
                t5.AddCell(celula)

            End If

            celula = New PdfPCell(New Phrase("Consulta via leitor de QR Code", fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t5.AddCell(celula)


            ' Like the key URL above, the QR code is drawn only when InformacoesSup carries it.
            If notaProcessada.NFe.InformacoesSup IsNot Nothing AndAlso notaProcessada.NFe.InformacoesSup.qrCode IsNot Nothing Then
                Dim textoQrCode As String = notaProcessada.NFe.InformacoesSup.qrCode
                ' The QR payload is the text stored in InformacoesSup.qrCode, drawn with the
                ' library's default encoding hints because the last argument is Nothing.
                Dim NFCeQrCode As iTextSharp.text.pdf.BarcodeQRCode = New iTextSharp.text.pdf.BarcodeQRCode(textoQrCode, 10, 10, Nothing)
                Dim NFCeImage As Image = NFCeQrCode.GetImage()
                ' Shrinks the generated image to 80% of its natural size so that it fits the
                ' narrow column. When no QR text exists this whole block is skipped and the
                ' protocol follows the QR caption directly.
                NFCeImage.ScalePercent(80)
                celula = New PdfPCell(NFCeImage)
                celula.Border = PdfPCell.NO_BORDER
                celula.HorizontalAlignment = Element.ALIGN_CENTER
                celula.Padding = 0
                t5.AddCell(celula)
            End If


            ' The printed time is the authorization's, dhRecbto of infProt.
            Dim protocolo As String = String.Format("Protocolo de Autorização: {0} {1:dd/MM/yyyy HH:mm:ss}",
                                                    notaProcessada.protNFe.infProt.nProt,
                                                    CDate(notaProcessada.protNFe.infProt.dhRecbto))
            ' The protocol line closes the document without a bottom rule.
            celula = New PdfPCell(New Phrase(protocolo, fonteCorpo))
            celula.HorizontalAlignment = Element.ALIGN_CENTER
            celula.Border = PdfPCell.NO_BORDER
            celula.Padding = 0.5
            t5.AddCell(celula)


            ' The order of these Add calls is the vertical order on the page. Close must come
            ' last: it finishes the PDF and releases the file, and a file from a run that stops
            ' before this line is left incomplete.
            Documento.Add(t0)
            Documento.Add(t1)
            Documento.Add(t2)
            Documento.Add(t3)
            Documento.Add(t4)
            Documento.Add(t5)
            Documento.Close()

        End Sub

        ''' <summary>
        ''' Builds a consultation URL from the note's fields. strParaConsulta and strQrCode carry
        ''' the same parameters, but only strParaConsulta appends the security code after cIdToken.
        ''' That string is used solely to compute cHashQRCode, so the code itself never appears in
        ''' the returned URL, only its hash. The branch on dest decides whether the cDest parameter
        ''' is present.
        ''' </summary>
        Private Function GerarQrCode(ByVal nfe As NotaProcessada.NFeProcessada,
                                     ByVal isHomologacao As Boolean,
                                     ByVal siglaEstado As Integer,
                                     ByVal CodigoSegurancaNFCeHomologacao As String,
                                     ByVal CodigoSegurancaNFCeProducao As String,
                                     ByVal DigestValue As String) As String

            ' The base address comes from UrlConsultaNFCe for the given state and environment, and
            ' the query string is appended after "?".
            Dim url As String = UrlConsultaNFCe.UrlConsulta(siglaEstado, isHomologacao)
            Dim strParaConsulta As String = ""
            Dim strQrCode As String = ""

            If nfe.NFe.InformacoesNfe.dest Is Nothing Then

                ' dhEmi and DigestValue go through StringToHex before entering the query. For
                ' example, the text "2T" becomes "3254".
                strParaConsulta = String.Format("chNFe={0}&nVersao={1}&tpAmb={2}&dhEmi={3}&vNF={4}&vICMS={5}&digVal={6}&cIdToken=000001{7}", _
                                                nfe.NFe.InformacoesNfe.Id.Replace("NFe", ""), _
                                                100, _
                                                CInt(nfe.NFe.InformacoesNfe.ide.tpAmb), _
                                                StringToHex(nfe.NFe.InformacoesNfe.ide.dhEmi), _
                                                nfe.NFe.InformacoesNfe.total.ICMSTot.vNF, _
                                                nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS, _
                                                StringToHex(DigestValue), _
                                                If(isHomologacao, CodigoSegurancaNFCeHomologacao.ToUpper, CodigoSegurancaNFCeProducao.ToUpper))

                strQrCode = String.Format("chNFe={0}&nVersao={1}&tpAmb={2}&dhEmi={3}&vNF={4}&vICMS={5}&digVal={6}&cIdToken=000001", _
                                          nfe.NFe.InformacoesNfe.Id.Replace("NFe", ""), _
                                          100, _
                                          CInt(nfe.NFe.InformacoesNfe.ide.tpAmb), _
                                          StringToHex(nfe.NFe.InformacoesNfe.ide.dhEmi), _
                                          nfe.NFe.InformacoesNfe.total.ICMSTot.vNF, _
                                          nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS, _
                                          StringToHex(DigestValue))

            Else

                ' With a consumer present, cDest carries dest.Item and the later parameters shift
                ' one placeholder to the right compared with the branch above.
                strParaConsulta = String.Format("chNFe={0}&nVersao={1}&tpAmb={2}&cDest={3}&dhEmi={4}&vNF={5}&vICMS={6}&digVal={7}&cIdToken=000001{8}", _
                                                nfe.NFe.InformacoesNfe.Id.Replace("NFe", ""), _
                                                100, _
                                                CInt(nfe.NFe.InformacoesNfe.ide.tpAmb), _
                                                If(nfe.NFe.InformacoesNfe.dest Is Nothing, "", nfe.NFe.InformacoesNfe.dest.Item), _
                                                StringToHex(nfe.NFe.InformacoesNfe.ide.dhEmi), _
                                                nfe.NFe.InformacoesNfe.total.ICMSTot.vNF, _
                                                nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS, _
                                                StringToHex(DigestValue), _
                                                If(isHomologacao, CodigoSegurancaNFCeHomologacao.ToUpper, CodigoSegurancaNFCeProducao.ToUpper))

                ' This must list the same parameters in the same order as strParaConsulta, minus
                ' the code. Otherwise the hash would not match the query it is appended to.
                strQrCode = String.Format("chNFe={0}&nVersao={1}&tpAmb={2}&cDest={3}&dhEmi={4}&vNF={5}&vICMS={6}&digVal={7}&cIdToken=000001", _
                                          nfe.NFe.InformacoesNfe.Id.Replace("NFe", ""), _
                                          100, _
                                          CInt(nfe.NFe.InformacoesNfe.ide.tpAmb), _
                                          If(nfe.NFe.InformacoesNfe.dest Is Nothing, "", nfe.NFe.InformacoesNfe.dest.Item), _
                                          StringToHex(nfe.NFe.InformacoesNfe.ide.dhEmi), _
                                          nfe.NFe.InformacoesNfe.total.ICMSTot.vNF, _
                                          nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS, _
                                          StringToHex(DigestValue))

            End If

            ' SHA-1 yields 20 bytes, which getSHA1Hash renders as 40 lowercase hex digits; ToUpper
            ' turns them into uppercase digits.
            Dim cHashQRCode As String = getSHA1Hash(strParaConsulta).ToUpper
            ' The final shape is base?chNFe=…&cIdToken=000001&cHashQRCode=<40 hex digits>.
            url = String.Format("{0}?{1}&cHashQRCode={2}", url, strQrCode, cHashQRCode)

            Return url

        End Function

        ''' <summary>
        ''' Converts each character to its code via Asc and formats it with at least two lowercase
        ''' hex digits. ASCII characters give two digits each: "A" becomes "41", so "A1" becomes
        ''' "4131". An empty string returns "".
        ''' </summary>
        Function StringToHex(ByVal text As String) As String

            Dim xStr, x As String

            xStr = ""

            For i As Integer = 0 To text.Length - 1
                ' Asc returns the character's code in the current ANSI code page, so characters
                ' outside ASCII depend on the machine's code page.
                x = Asc(text.Substring(i, 1)).ToString("x2")
                xStr = xStr + x
            Next

            Return xStr

        End Function

        ''' <summary>
        ''' Hashes the ASCII bytes of the input with SHA-1 and returns the digest as 40 lowercase
        ''' hex digits.
        ''' </summary>
        Function getSHA1Hash(ByVal strToHash As String) As String

            Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
            ' The ASCII encoding turns every non-ASCII character into "?" before hashing. Inputs
            ' that differ only in such characters therefore hash the same.
            Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

            bytesToHash = sha1Obj.ComputeHash(bytesToHash)

            Dim strResult As String = ""

            ' Each byte becomes two hex digits, and "x2" keeps leading zeros, so 0x0A becomes "0a"
            ' and the result is always 40 characters long.
            For Each b As Byte In bytesToHash
                strResult += b.ToString("x2")
            Next

            Return strResult

        End Function

        ''' <summary>
        ''' Builds a consultation URL in a single String.Format with the state fixed to PR and false
        ''' as the environment flag. The raw field values are inserted directly, without hex
        ''' encoding, and Id keeps its prefix. No hash is computed here; the cHashQRCode parameter
        ''' receives the text given as the last format argument.
        ''' </summary>
        Private Function GerarQrCode(ByVal nfe As NotaProcessada.NFeProcessada, ByVal codigoSeguranca As String) As String

            Dim url As String = UrlConsultaNFCe.UrlConsulta(SiglaUf.PR, False)
            url = String.Format("{0}?chNFe={1}&nVersao={2}&tpAmb={3}&cDest={4}&dhEmi={5}&vNF={6}&vICMS={7}&digVal={8}&cIdToken={9}&cHashQRCode={10}", _
                                url, _
                                nfe.NFe.InformacoesNfe.Id, _
                                1, _
                                nfe.NFe.InformacoesNfe.ide.tpAmb, _
                                If(nfe.NFe.InformacoesNfe.dest Is Nothing, "", nfe.NFe.InformacoesNfe.dest.Item), _
                                nfe.NFe.InformacoesNfe.ide.dhEmi, _
                                nfe.NFe.InformacoesNfe.total.ICMSTot.vNF, _
                                nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS, _
                                nfe.NFe.Signature.SignedInfo.Reference.DigestValue.ToString, _
                                codigoSeguranca, "cHashQRCode")

            Return url

        End Function

    End Class

End Namespace
