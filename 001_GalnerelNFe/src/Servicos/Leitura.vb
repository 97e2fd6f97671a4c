' Reads NF-e XML from files or streams into the generated serializable classes. Each path overload
' opens the file read-only and delegates to its stream overload, which uses XmlSerializer for the
' expected root type. IdentificarVersao instead scans elements for a versao attribute.
' LerNotaProcessadaComProtocolo also accepts a processed CTe: it searches the text for protCTe,
' rewinds, deserializes CTeProcessado and maps it onto NFeProcessada, so the result has the same
' type either way.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Galnerel.NFe.Core
Imports Galnerel.NFe.Nota200
Imports Galnerel.NFe.NotaProcessada

Namespace Servicos


    Public Class Leitura

        ''' <summary>
        ''' Returns on the first element that has attributes and a non-blank versao. For example, an
        ''' element with versao 3.10 gives Versao310, and one with versao 4.00 gives Desconhecida at
        ''' once, without looking further.
        ''' </summary>
        Public Shared Function IdentificarVersao(ByVal caminho As String) As VersaoNFe

            Using reader = XmlReader.Create(caminho)

                reader.MoveToContent()

                ' Read runs before the first check, so the element MoveToContent stopped on, the
                ' root, is passed over and the search begins with the nodes after it.
                While reader.Read()

                    ' Elements whose attributes do not include versao get Nothing from
                    ' GetAttribute, fail the non-blank test and are skipped, so the scan goes on.
                    If reader.NodeType = XmlNodeType.Element And reader.HasAttributes Then
                        Dim versao = reader.GetAttribute("versao")
                        If versao = "2.00" Then
                            Return VersaoNFe.Versao200
                        ElseIf versao = "3.10" Then
                            Return VersaoNFe.Versao310
                        Else
                            If Not String.IsNullOrWhiteSpace(versao) Then
                                Return VersaoNFe.Desconhecida
                            End If
                        End If
                    End If
                End While

                reader.Close()
            End Using

            ' Reached only when no element after the root carries a non-blank versao.
            Return VersaoNFe.Desconhecida
        End Function

        ''' <summary>
        ''' The Using block disposes the file stream even when deserialization throws.
        ''' </summary>
        Public Shared Function LerNotaProcessada(ByVal caminho As String) As NotaFiscalEletronica
            Using stream As FileStream = File.OpenRead(caminho)
                Dim nota = LerNotaProcessada(stream)
                stream.Close()
                Return nota
            End Using
        End Function

        ''' <summary>
        ''' The root must match NFeProcessada; only its NFe part is returned, and the protocol data
        ''' is dropped.
        ''' </summary>
        Public Shared Function LerNotaProcessada(ByVal stream As Stream) As NotaFiscalEletronica
            Dim serializador = New XmlSerializer(GetType(NotaProcessada.NFeProcessada))
            Dim retorno = DirectCast(serializador.Deserialize(stream), NFeProcessada)

            Return retorno.NFe
        End Function
        ''' <summary>
        ''' Retorna os dados contidos no arquivo XML de Nota Fiscal processada com protocolo de autorização, no Padrão 2.00. 
        ''' </summary>
        ''' <param name="caminho">String contendo o caminho onde está o arquivo XML</param>
        ''' 
        Public Shared Function LerNota200Processada(ByVal caminho As String) As TNfeProc
            Using stream As FileStream = File.OpenRead(caminho)
                Dim nota = LerNota200Processada(stream)
                stream.Close()
                Return nota
            End Using
        End Function

        ''' <summary>
        ''' Retorna os dados contidos no arquivo XML de Nota Fiscal processada com protocolo de autorização, no Padrão 2.00. 
        ''' </summary>
        ''' <param name="stream">Uma classe Stream contendo o arquivo XML da NFe</param>
        Public Shared Function LerNota200Processada(ByVal stream As Stream) As TNfeProc
            ' The root must match TNfeProc; unlike LerNotaProcessada, the whole object is
            ' returned, protocol included.
            Dim serializador = New XmlSerializer(GetType(TNfeProc))
            Return DirectCast(serializador.Deserialize(stream), TNfeProc)
        End Function

        Public Shared Function LerNotaEnvio(ByVal caminho As String) As NotaFiscalEletronica
            Using stream = File.OpenRead(caminho)
                Dim nota = LerNotaEnvio(stream)
                stream.Close()

                Return nota
            End Using
        End Function

        ''' <summary>
        ''' Returns the whole EnvioNFe batch, where LerNotaEnvio keeps only its first note.
        ''' </summary>
        Public Shared Function LerXmlEnvio(ByVal stream As Stream) As Envio.EnvioNFe
            Dim serializador = New XmlSerializer(GetType(Envio.EnvioNFe))
            Return DirectCast(serializador.Deserialize(stream), Envio.EnvioNFe)
        End Function

        Public Shared Function LerXmlEnvio(ByVal caminho As String) As Envio.EnvioNFe
            Using stream = File.OpenRead(caminho)
                Dim xml = LerXmlEnvio(stream)
                stream.Close()
                Return xml
            End Using
        End Function

        Public Shared Function LerNotaEnvio(ByVal stream As Stream) As NotaFiscalEletronica
            Dim serializador = New XmlSerializer(GetType(Envio.EnvioNFe))
            Dim retorno = DirectCast(serializador.Deserialize(stream), Envio.EnvioNFe)

            ' Only the first note of the batch is returned; an empty NFe array raises
            ' IndexOutOfRangeException, and a missing one raises NullReferenceException.
            Return retorno.NFe(0)
        End Function


        Public Shared Function LerNotaProcessadaComProtocolo(ByVal caminho As String) As NotaProcessada.NFeProcessada
            Using stream = File.OpenRead(caminho)
                Dim reader = New StreamReader(stream)
                ' Passes the same FileStream together with a StreamReader over it; the callee
                ' closes both, and the Using block disposes the stream again harmlessly.
                Return LerNotaProcessadaComProtocolo(stream, reader)
            End Using
        End Function

        ''' <summary>
        ''' The stream must be seekable, because it is rewound after being read to the end. Before
        ''' returning, the method closes and disposes both the reader and the caller's stream, so
        ''' the stream cannot be reused afterwards.
        ''' </summary>
        Public Shared Function LerNotaProcessadaComProtocolo(ByVal stream As Stream, Optional reader As StreamReader = Nothing) As NotaProcessada.NFeProcessada

            If reader Is Nothing Then
                reader = New StreamReader(stream)
            End If

            ' ReadToEnd loads the whole document as text only to look for the substring
            ' "<protCTe"; any document containing it anywhere is treated as a CTe.
            Dim ehCTe = reader.ReadToEnd().Contains("<protCTe")
            ' Rewinds the underlying stream so XmlSerializer reads from the start; the
            ' StreamReader has already buffered the text and is not read again.
            stream.Position = 0

            Dim retorno As NotaProcessada.NFeProcessada

            If ehCTe Then
                retorno = LerCTeProcessadoComProtocolo(stream)
            Else
                Dim serializador = New XmlSerializer(GetType(NotaProcessada.NFeProcessada))
                retorno = DirectCast(serializador.Deserialize(stream), NotaProcessada.NFeProcessada)
            End If

            reader.Close()
            reader.Dispose()

            stream.Close()
            stream.Dispose()

            Return retorno
        End Function

        Private Shared Function LerCTeProcessadoComProtocolo(ByVal stream As Stream) As NotaProcessada.NFeProcessada
            Dim serializador = New XmlSerializer(GetType(CTe.CTeProcessado))
            Dim retorno = DirectCast(serializador.Deserialize(stream), CTe.CTeProcessado)
            Return ConverterCTeEmNFe(retorno)
        End Function

        ''' <summary>
        ''' Builds a new NFeProcessada from a processed CTe, filling the protocol, identification,
        ''' issuer, totals, transport, recipient and additional information. Fields with no CTe
        ''' counterpart keep their defaults, and ide.mod is set to ModeloDocumento.CTE, which marks
        ''' the result as coming from a CTe.
        ''' </summary>
        Private Shared Function ConverterCTeEmNFe(ByVal cte As CTe.CTeProcessado) As NotaProcessada.NFeProcessada
            Dim nfe = New NotaProcessada.NFeProcessada()

            nfe.protNFe = New Core.ProtocoloNFe()

            ' The signature is copied only when present, so a protocol without one leaves
            ' protNFe.Signature as Nothing.
            If cte.protCTe.Signature IsNot Nothing Then
                nfe.protNFe.Signature = cte.protCTe.Signature           'pegando a assinatura para incluir no XML de cancelamento.
            End If

            nfe.protNFe.infProt = New Core.InformacaoProtocolo()
            nfe.protNFe.infProt.Id = cte.protCTe.infProt.Id
            nfe.protNFe.infProt.cStat = cte.protCTe.infProt.cStat
            ' The CTe key chCTe is stored in the NFe key field chNFe.
            nfe.protNFe.infProt.chNFe = cte.protCTe.infProt.chCTe
            nfe.protNFe.infProt.dhRecbto = cte.protCTe.infProt.dhRecbto
            nfe.protNFe.infProt.digVal = cte.protCTe.infProt.digVal
            nfe.protNFe.infProt.nProt = cte.protCTe.infProt.nProt
            nfe.protNFe.infProt.tpAmb = cte.protCTe.infProt.tpAmb
            nfe.protNFe.infProt.verAplic = cte.protCTe.infProt.verAplic
            nfe.protNFe.infProt.xMotivo = cte.protCTe.infProt.xMotivo
            nfe.protNFe.versao = cte.protCTe.versao
            nfe.versao = cte.versao

            ' Each nested object is created before its fields are assigned; otherwise the
            ' assignments below would hit Nothing and throw.
            nfe.NFe = New Nota200.NotaFiscalEletronica()
            nfe.NFe.InformacoesNfe = New InformacoesNFe
            nfe.NFe.InformacoesNfe.ide = New IdentificacaoNFe()
            nfe.NFe.InformacoesNfe.emit = New EmitenteNFe()
            nfe.NFe.InformacoesNfe.total = New DadosTotaisNFe()
            nfe.NFe.InformacoesNfe.total.ICMSTot = New ValoresTotaisIcms()

            If cte.CTe.Signature IsNot Nothing Then
                nfe.NFe.Signature = cte.CTe.Signature
            End If

            nfe.NFe.InformacoesNfe.Id = cte.CTe.infCte.Id
            nfe.NFe.InformacoesNfe.ide.mod = Core.ModeloDocumento.CTE
            nfe.NFe.InformacoesNfe.ide.serie = cte.CTe.infCte.ide.serie
            ' The CTe number nCT fills the note number nNF.
            nfe.NFe.InformacoesNfe.ide.nNF = cte.CTe.infCte.ide.nCT
            nfe.NFe.InformacoesNfe.ide.dhEmi = cte.CTe.infCte.ide.dhEmi
            ' emit.Item receives the issuer's CNPJ.
            nfe.NFe.InformacoesNfe.emit.Item = cte.CTe.infCte.emit.CNPJ
            ' xJust carries the two municipality codes joined by a pipe; for example, cMunIni 111
            ' and cMunFim 222 give "111|222".
            nfe.NFe.InformacoesNfe.ide.xJust = cte.CTe.infCte.ide.cMunIni & "|" & cte.CTe.infCte.ide.cMunFim

            ' Each total starts at zero, except vTotTrib, taken from imp, and vNF, taken from
            ' vTPrest. For example, a vTPrest of 150.00 becomes a vNF of 150.00, and the rest stay
            ' 0 unless the blocks below fill them.
            nfe.NFe.InformacoesNfe.total.ICMSTot.vSeg = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vTotTrib = cte.CTe.infCte.imp.vTotTrib
            nfe.NFe.InformacoesNfe.total.ICMSTot.vBC = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vBCST = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vProd = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vST = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vOutro = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vDesc = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vFrete = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vIPI = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vCOFINS = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vII = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vPIS = 0
            nfe.NFe.InformacoesNfe.total.ICMSTot.vNF = cte.CTe.infCte.vPrest.vTPrest

            'Preenchendo os dados dos produtos da nota de serviço de acordo com o valor de imposto total do CTe
            If cte.CTe.infCte.InfoCTeNormal IsNot Nothing AndAlso _
                cte.CTe.infCte.InfoCTeNormal.infDoc IsNot Nothing AndAlso _
                cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNF IsNot Nothing Then

                ' Five totals come from InfoNF only when InfoCTeNormal, infDoc and InfoNF all
                ' exist; vBC and vICMS may then be overwritten by the ICMS block below.
                nfe.NFe.InformacoesNfe.total.ICMSTot.vBC = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNF.vBC
                nfe.NFe.InformacoesNfe.total.ICMSTot.vBCST = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNF.vBCST
                nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNF.vICMS
                nfe.NFe.InformacoesNfe.total.ICMSTot.vProd = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNF.vProd
                nfe.NFe.InformacoesNfe.total.ICMSTot.vST = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNF.vST


            End If

            ' Carregando informações de valores do imposto se houver
            If cte.CTe.infCte.imp.ICMS IsNot Nothing Then
                ' The runtime type of Item picks the branch. Only ICMS00, ICMS20 and ICMS90 supply
                ' vBC and vICMS; any other type keeps the values already set, either zero or those
                ' from InfoNF. For example, an ICMS00 with vBC 100 and vICMS 12 gives totals of
                ' 100 and 12.
                Dim tipo As Type = cte.CTe.infCte.imp.ICMS.Item.GetType

                If (tipo = GetType(CTe.ICMS00)) Then
                    Dim icms = DirectCast(cte.CTe.infCte.imp.ICMS.Item, CTe.ICMS00)
                    nfe.NFe.InformacoesNfe.total.ICMSTot.vBC = icms.vBC
                    nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS = icms.vICMS

                ElseIf (tipo = GetType(CTe.ICMS20)) Then
                    Dim icms = DirectCast(cte.CTe.infCte.imp.ICMS.Item, CTe.ICMS20)
                    nfe.NFe.InformacoesNfe.total.ICMSTot.vBC = icms.vBC
                    nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS = icms.vICMS

                ElseIf (tipo = GetType(CTe.ICMS90)) Then
                    Dim icms = DirectCast(cte.CTe.infCte.imp.ICMS.Item, CTe.ICMS90)
                    nfe.NFe.InformacoesNfe.total.ICMSTot.vBC = icms.vBC
                    nfe.NFe.InformacoesNfe.total.ICMSTot.vICMS = icms.vICMS

                End If
            End If

            nfe.NFe.InformacoesNfe.transp = New DadosTransporteNFe()
            ' Freight mode is always SemFrete, whatever the CTe holds.
            nfe.NFe.InformacoesNfe.transp.modFrete = ModalidadeFrete.SemFrete '9

            nfe.NFe.InformacoesNfe.dest = New DestinatarioNFe
            ' Recipient fields are copied one by one. ItemElementName travels with Item so the
            ' serializer writes the value under the same element name it had in the CTe.
            nfe.NFe.InformacoesNfe.dest.IE = cte.CTe.infCte.dest.IE
            nfe.NFe.InformacoesNfe.dest.ISUF = cte.CTe.infCte.dest.ISUF
            nfe.NFe.InformacoesNfe.dest.Item = cte.CTe.infCte.dest.Item
            nfe.NFe.InformacoesNfe.dest.email = cte.CTe.infCte.dest.email
            nfe.NFe.InformacoesNfe.dest.ItemElementName = cte.CTe.infCte.dest.ItemElementName


            ' Carregando informações adicionais se houver
            nfe.NFe.InformacoesNfe.infAdic = New InformacoesAdicionaisNFe()

            'Carregando informações adicionais de interesse do fisco, nesse caso o CST da operação
            If cte.CTe.infCte.imp.infAdFisco IsNot Nothing Then
                ' infAdic always exists at this point, but infAdFisco is filled only when the CTe
                ' has one.
                nfe.NFe.InformacoesNfe.infAdic.infAdFisco = cte.CTe.infCte.imp.infAdFisco
            End If

            If cte.CTe.infCte.compl IsNot Nothing Then

                If cte.CTe.infCte.compl.ObsCont IsNot Nothing Then
                    If cte.CTe.infCte.compl.ObsCont.Length > 0 Then
                        ' The array is allocated only for a non-empty ObsCont; with zero entries
                        ' the loop runs no times and obsCont stays Nothing. Two entries give an
                        ' upper bound of 1 and indexes 0 and 1.
                        nfe.NFe.InformacoesNfe.infAdic.obsCont = New ObservacaoContribuinte(cte.CTe.infCte.compl.ObsCont.Length - 1) {}
                    End If

                    For i As Integer = 0 To cte.CTe.infCte.compl.ObsCont.Length - 1
                        nfe.NFe.InformacoesNfe.infAdic.obsCont(i) = New ObservacaoContribuinte()
                        nfe.NFe.InformacoesNfe.infAdic.obsCont(i).xTexto = cte.CTe.infCte.compl.ObsCont(i).xTexto
                    Next
                End If

                If cte.CTe.infCte.compl.ObsFisco IsNot Nothing Then
                    If cte.CTe.infCte.compl.ObsFisco.Length > 0 Then
                        ' ObsFisco follows the same rule: no array when the list is empty,
                        ' otherwise one entry per element with only xTexto copied.
                        nfe.NFe.InformacoesNfe.infAdic.obsFisco = New ObservacoesAdicionaisFisco(cte.CTe.infCte.compl.ObsFisco.Length - 1) {}
                    End If

                    For i As Integer = 0 To cte.CTe.infCte.compl.ObsFisco.Length - 1
                        nfe.NFe.InformacoesNfe.infAdic.obsFisco(i) = New ObservacoesAdicionaisFisco()
                        nfe.NFe.InformacoesNfe.infAdic.obsFisco(i).xTexto = cte.CTe.infCte.compl.ObsFisco(i).xTexto
                    Next
                End If
            End If

            'Carregando informações de Notas da CTe
            If cte.CTe.infCte.InfoCTeNormal IsNot Nothing AndAlso cte.CTe.infCte.InfoCTeNormal.infDoc IsNot Nothing AndAlso cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNFe IsNot Nothing Then
                If cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNFe.Length > 0 Then
                    ' Each referenced NFe copies just chave and dPrev into infDocRef. As above, an
                    ' empty InfoNFe list leaves infDocRef as Nothing.
                    nfe.NFe.InformacoesNfe.infAdic.infDocRef = New InformacoesDocumentosReferenciados(cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNFe.Length - 1) {}
                End If

                For i As Integer = 0 To cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNFe.Length - 1
                    nfe.NFe.InformacoesNfe.infAdic.infDocRef(i) = New InformacoesDocumentosReferenciados()
                    nfe.NFe.InformacoesNfe.infAdic.infDocRef(i).chave = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNFe(i).chave
                    nfe.NFe.InformacoesNfe.infAdic.infDocRef(i).dPrev = cte.CTe.infCte.InfoCTeNormal.infDoc.InfoNFe(i).dPrev
                Next
            End If


            Return nfe
        End Function

    End Class

End Namespace
