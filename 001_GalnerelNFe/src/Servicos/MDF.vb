Imports Galnerel.NFe.wsMDFeRecepcao
Imports Galnerel.NFe.wsMDFeRetRecepcao
Imports Galnerel.NFe.wsMDFeRecepcaoEvento
Imports System.Security.Cryptography.X509Certificates
Imports Galnerel.NFe.MDFe
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization

Namespace Servicos
    ''' <summary>
    ''' Builds, signs and sends MDF-e lots and events, and queries their receipts, using the
    ''' environment and certificate held in the two fields below.
    ''' </summary>
    Public Class MDF
        Private _Certificado As X509Certificate2
        Private _TipoAmbiente As MDFe.TAmb

        ''' <summary>
        ''' Disponibiliza métodos para a emissão de MDFe
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Disponibiliza métodos para a emissão de MDFe
        ''' </summary>
        ''' <param name="tipoAmbiente">Ambiente destino das notas, homologação ou produção</param>
        ''' <param name="certificado">Certificado usado para transmissão e assinatura das notas</param>
        Public Sub New(ByVal tipoAmbiente As Galnerel.NFe.Core.TipoAmbiente, ByVal certificado As X509Certificate2)
            ' The Core environment value is stored as MDFe.TAmb by its numeric value. Later
            ' comparisons with TAmb.Homologacao depend on both enums using the same numbers.
            _TipoAmbiente = tipoAmbiente
            _Certificado = certificado
        End Sub

        ''' <summary>
        ''' Disponibiliza métodos para a emissão de MDFe
        ''' </summary>
        ''' <param name="TipoAmbiente">Ambiente destino das MDFe, homologação ou produção</param>
        ''' <param name="caminhoCertificado">Caminho absoluto do certificado a ser usado na transmissão e assinatura das MDFe</param>
        ''' <param name="senhaCertificado">Senha do certificado PFX</param>
        ''' <param name="certificadoA3">Certificado que será lido do repositório de certificados do windows</param>
        Public Sub New(ByVal TipoAmbiente As Galnerel.NFe.Core.TipoAmbiente, ByVal caminhoCertificado As String, ByVal senhaCertificado As String, Optional ByVal certificadoA3 As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing)
            _TipoAmbiente = TipoAmbiente
            If certificadoA3 Is Nothing Then
                ' MachineKeySet keeps the private key in the machine key store, so loading does
                ' not depend on a loaded user profile.
                _Certificado = New X509Certificate2(caminhoCertificado, senhaCertificado, X509KeyStorageFlags.MachineKeySet)
            Else
                ' When an A3 certificate is given, caminhoCertificado and senhaCertificado are
                ' ignored.
                _Certificado = New X509Certificate2(certificadoA3)
            End If
        End Sub

        ''' <summary>
        ''' Replaces both settings. An instance built with the parameterless constructor fails
        ''' certificate checks until this is called.
        ''' </summary>
        Public Sub TipoAmbienteCertificado(ByVal tipoAmbiente As Galnerel.NFe.Core.TipoAmbiente, ByVal certificado As X509Certificate2)
            _TipoAmbiente = tipoAmbiente
            _Certificado = certificado
        End Sub

        ''' <summary>
        ''' Verifica se o certificado que será usado na manipulação da nota está dentro do prazo de validade.
        ''' </summary>
        Private Sub VerificaCertificado()
            'Checa se o certificado foi carregado
            If _Certificado Is Nothing Then
                Throw New System.ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
            End If
            'Checa se a chave privada do certificado está disponível
            If Not _Certificado.HasPrivateKey Then
                ' Signing and TLS client authentication both need the private key, so a
                ' certificate without one is rejected before any work is done.
                Throw New Galnerel.NFe.Core.CertificadoInvalidoException
            End If
            'Checa o prazo de validade do certificado.
            If (_Certificado.NotAfter < Date.Now) Or (_Certificado.NotBefore > Date.Now) Then
                Throw New Galnerel.NFe.Core.CertificadoExpiradoException
            End If
        End Sub

        ''' <summary>
        ''' Serializa e assina uma MDFe
        ''' </summary>
        ''' <param name="idLote">Identificador do lote de envio. Automaticamente convertido para string</param>
        ''' <param name="mdfe">Nota à ser serializada e assinada. Está variável será alterada adicionando as informações da assinatura.</param>
        ''' <param name="caminhoSalvar">Caminho absoluto do arquivo XML a ser criado</param>
        Public Sub GerarMDFeEAssinar(ByVal idLote As Integer, ByRef mdfe As MDFe.MDFe, ByVal caminhoSalvar As String)
            Try
                'Verifica se o certificado está dentro do prazo de validade
                VerificaCertificado()

                'Instancia o xmlserializer com a classe envioMDFe
                Dim xsE As New XmlSerializer(GetType(MDFe.envioMDFe))
                'E um objeto do tipo envioMDFe para conter o lote
                Dim em As New MDFe.envioMDFe
                'Propriedades da classe
                em.idLote = idLote
                ' This versao must match the versaoDados "1.00" sent in the SOAP header by
                ' EnviarMDFe.
                em.versao = "1.00"
                em.MDFe = mdfe
                'Serializa o objeto gerando o xml
                Dim ms As New MemoryStream
                Dim nsE As New XmlSerializerNamespaces
                ' An empty prefix makes the mdfe namespace the default, so the elements carry no
                ' prefix.
                nsE.Add("", "http://www.portalfiscal.inf.br/mdfe")

                xsE.Serialize(ms, em, nsE)

                ' Rewinds the stream; loading from the end position would find no content.
                ms.Position = 0
                Dim xmlNota As New Xml.XmlDocument
                xmlNota.Load(ms)

                ' Normalizes the declared encoding to upper-case "UTF-8" before signing and
                ' saving.
                If xmlNota.FirstChild.NodeType = Xml.XmlNodeType.XmlDeclaration Then
                    CType(xmlNota.FirstChild, XmlDeclaration).Encoding = "UTF-8"
                End If

                'É preciso corrigir a assinatura pois á adicionado um atributo xmlns=""
                Dim ass As New Assinatura(_Certificado)
                ' Only the first MDFe in the lot is signed. If MDFe or infMDFe is absent, Item(0)
                ' returns Nothing.
                ass.AssinarNota(xmlNota.GetElementsByTagName("MDFe").Item(0), xmlNota.GetElementsByTagName("infMDFe").Item(0))

                ' Any previous file at this path is replaced.
                If System.IO.File.Exists(caminhoSalvar) Then
                    System.IO.File.Delete(caminhoSalvar)
                End If

                ' The document is saved only after signing. Any edit made to xmlNota after this
                ' point would break the signature digest.
                Using txt As New FullEndingXmlTextWritter(caminhoSalvar, Encoding.UTF8)
                    xmlNota.Save(txt)
                    txt.Close()
                End Using

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Envia um arquivo XML de MDF assinada e serializada para os servidores da Sefaz
        ''' </summary>
        ''' <param name="uf">Código do estado destino das notas. É necessário para rotear o envio para o servidor correto.</param>
        ''' <param name="caminhoXml">Caminho absoluto do arquivo XML das MDF.</param>
        ''' <param name="caminhoSalvar">Caminho absoluto onde o arquivo XML da resposta será salvo.</param>
        ''' <returns>Retorna um objeto do tipo RetornoEnvioMDFe com o resultado do envio</returns>
        Public Function EnviarMDFe(ByVal uf As TCodUfIBGE, ByVal caminhoXml As String, ByVal caminhoSalvar As String) As RetornoEnvioMDFe
            Try
                'Verifica se o certificado está dentro do prazo de validade
                VerificaCertificado()

                Dim xml As New XmlDocument()
                xml.Load(caminhoXml)
                ' Declared as Object, so the member calls below are late-bound and resolved only
                ' at run time. A wrong member name fails only when the line runs.
                Dim recepcao As Object

                If _TipoAmbiente <> Galnerel.NFe.MDFe.TAmb.Homologacao Then
                    recepcao = New wsMDFeRecepcao.MDFeRecepcao()
                    recepcao.mdfeCabecMsgValue = New wsMDFeRecepcao.mdfeCabecMsg()
                Else
                    recepcao = New br.gov.rs.sefaz.mdfeHRecepcao.MDFeRecepcao()
                    recepcao.mdfeCabecMsgValue = New br.gov.rs.sefaz.mdfeHRecepcao.mdfeCabecMsg()
                End If

                ' The certificate is presented for TLS client authentication on the call. It is
                ' separate from the XML signature already in the file.
                recepcao.ClientCertificates.Add(_Certificado)
                recepcao.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap12

                ' The state code in the header routes the request. versaoDados must match the
                ' versao of the lot being sent.
                recepcao.mdfeCabecMsgValue.cUF = uf
                recepcao.mdfeCabecMsgValue.versaoDados = "1.00"
                Dim retorno As Object = recepcao.mdfeRecepcaoLote(xml)

                Dim doc As New XmlDocument()
                ' Copies the response into its own document so the saved file holds only the
                ' response element.
                doc.LoadXml(retorno.OuterXml)

                If System.IO.File.Exists(caminhoSalvar) Then
                    System.IO.File.Delete(caminhoSalvar)
                End If

                ' The raw response is written before deserializing, so it is kept even when
                ' deserialization throws.
                doc.Save(caminhoSalvar)

                'Desserializando o resultado obtido
                Return CType(New XmlSerializer(GetType(RetornoEnvioMDFe)).Deserialize(New XmlNodeReader(retorno)), RetornoEnvioMDFe)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Gera um XML para consultar o resultado do processamento de um lote.
        ''' </summary>
        ''' <param name="nrec">Número do recibo de operação, gerado pelo método EnviarMDFe. Automaticamente convertido para string</param>
        ''' <param name="caminhoSalvar">Caminho absoluto onde o arquivo XML será salvo.</param>
        Public Sub GerarRecibo(ByVal nrec As String, ByVal caminhoSalvar As String)
            ' Nothing is signed or sent here, so the certificate is not checked.
            Try
                Dim rec As New TConsReciMDFe
                rec.nRec = nrec
                ' tpAmb must be the environment the lot was sent to.
                rec.tpAmb = _TipoAmbiente
                rec.versao = "1.00"

                Dim xsE As New XmlSerializer(GetType(TConsReciMDFe))
                Dim ms As New MemoryStream
                Dim nsE As New XmlSerializerNamespaces
                nsE.Add("", "http://www.portalfiscal.inf.br/mdfe")

                xsE.Serialize(ms, rec, nsE)

                ms.Position = 0
                Dim xmlConsulta As New Xml.XmlDocument
                xmlConsulta.Load(ms)

                If xmlConsulta.FirstChild.NodeType = Xml.XmlNodeType.XmlDeclaration Then
                    CType(xmlConsulta.FirstChild, XmlDeclaration).Encoding = "UTF-8"
                End If

                If System.IO.File.Exists(caminhoSalvar) Then
                    System.IO.File.Delete(caminhoSalvar)
                End If

                Using txt As New FullEndingXmlTextWritter(caminhoSalvar, Encoding.UTF8)
                    xmlConsulta.Save(txt)
                    txt.Close()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Envia um arquivo XML de Consulta Recibo serializado para consultar o resultado do processamento de um lote.
        ''' </summary>
        ''' <param name="uf">Código do estado destino das notas. São necessarios para rotear o envio para o servidor correto.</param>
        ''' <param name="caminhoXml">Caminho absoluto do arquivo XML de Consulta Recibo.</param>
        ''' <param name="caminhoSalvar">Caminho absoluto onde o arquivo XML da resposta será salvo.</param>
        ''' <returns>Retorna um objeto do tipo TRetConsReciMDFe com o resultado da consulta</returns>
        Public Function ConsultarRecibo(ByVal uf As TCodUfIBGE, ByVal caminhoXml As String, ByVal caminhoSalvar As String) As TRetConsReciMDFe
            Try
                'Verifica se o certificado está dentro do prazo de validade
                VerificaCertificado()

                ' Late-bound like the client in EnviarMDFe.
                Dim retRecepcao As Object
                If _TipoAmbiente <> Galnerel.NFe.MDFe.TAmb.Homologacao Then
                    retRecepcao = New wsMDFeRetRecepcao.MDFeRetRecepcao()
                    retRecepcao.mdfeCabecMsgValue = New wsMDFeRetRecepcao.mdfeCabecMsg()
                Else
                    retRecepcao = New br.gov.rs.sefaz.mdfeHRetRecepcao.MDFeRetRecepcao()
                    retRecepcao.mdfeCabecMsgValue = New br.gov.rs.sefaz.mdfeHRetRecepcao.mdfeCabecMsg()
                End If

                retRecepcao.ClientCertificates.Add(_Certificado)
                retRecepcao.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap12
                retRecepcao.mdfeCabecMsgValue.cUF = uf
                retRecepcao.mdfeCabecMsgValue.versaoDados = "1.00"

                Dim doc As New XmlDocument()
                doc.Load(caminhoXml)
                ' The query file is sent exactly as loaded. GerarRecibo produces it.
                Dim retorno = retRecepcao.mdfeRetRecepcao(doc)

                Dim docSalvar As New XmlDocument()
                docSalvar.LoadXml(retorno.OuterXml)

                If System.IO.File.Exists(caminhoSalvar) Then
                    System.IO.File.Delete(caminhoSalvar)
                End If

                ' The raw response is saved before deserialization for the same reason as in
                ' EnviarMDFe.
                docSalvar.Save(caminhoSalvar)

                'Desserializando o resultado obtido
                Return CType(New XmlSerializer(GetType(TRetConsReciMDFe)).Deserialize(New XmlNodeReader(retorno)), TRetConsReciMDFe)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Anexa o protocolo a MDFe e salva em um arquivo XML
        ''' </summary>
        ''' <param name="caminhoMDFe">Caminho do arquivo XML da MDFe</param>
        ''' <param name="caminhoProtocolo">Caminho do arquivo XML de onde o protocolo será lido</param>
        ''' <param name="caminhoSalvar">Caminho do arquivo XML onde será salvo o resultado do processo</param>
        ''' <returns>True caso o processo seja realizado ou False caso o protocolo não contenha sucesso</returns>
        Public Function AnexarProtocoloMDFe(ByVal caminhoMDFe As String, ByVal caminhoProtocolo As String, ByVal caminhoSalvar As String) As Boolean

            ' No certificate check is done here: the signed MDFe and the protocol are only
            ' combined, not re-signed or sent.
            Try
                Dim xmlMDFe As New XmlDocument()
                Dim xmlProtocolo As New XmlDocument()
                Dim xmlMDFeProc As New XmlDocument()

                xmlMDFe.Load(caminhoMDFe)
                xmlProtocolo.Load(caminhoProtocolo)

                ' The new document wraps the signed MDFe and its protMDFe in an mdfeProc root in
                ' the mdfe namespace.
                xmlMDFeProc.AppendChild(xmlMDFeProc.CreateXmlDeclaration("1.0", "UTF-8", ""))
                Dim nodeMDFeProc As XmlNode = xmlMDFeProc.CreateNode(XmlNodeType.Element, "mdfeProc", "http://www.portalfiscal.inf.br/mdfe")

                ' A deep import copies the signed MDFe unchanged. Only the first MDFe element of
                ' the file is used.
                nodeMDFeProc.AppendChild(xmlMDFeProc.ImportNode(xmlMDFe.GetElementsByTagName("MDFe")(0), True))
                'Verifica se o protocolo contém sucesso
                If (xmlProtocolo.ChildNodes(0).Item("protMDFe") IsNot Nothing) Then
                    nodeMDFeProc.AppendChild(xmlMDFeProc.ImportNode(xmlProtocolo.ChildNodes(0).Item("protMDFe"), True))
                Else
                    Return False
                End If

                ' The root is attached after its children are built, so the document gets exactly
                ' one element.
                xmlMDFeProc.AppendChild(nodeMDFeProc)
                xmlMDFeProc.DocumentElement.SetAttribute("versao", "1.00")

                xmlMDFeProc.Save(caminhoSalvar)
            Catch ex As Exception
                Throw ex
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Serializa e assina um evento de MDFe
        ''' </summary>
        ''' <param name="evento">Evento à ser serializado e assinado.</param>
        ''' <param name="caminhoSalvar">Caminho absoluto onde o arquivo XML será salvo</param>
        Public Sub GerarEventoMDFe(ByRef evento As MDFe.TEvento, ByVal caminhoSalvar As String)
            Try
                Dim xsE As New XmlSerializer(GetType(MDFe.TEvento))
                Dim ms As New MemoryStream
                Dim nsE As New XmlSerializerNamespaces
                nsE.Add("", "http://www.portalfiscal.inf.br/mdfe")

                xsE.Serialize(ms, evento, nsE)
                ms.Position = 0
                Dim xmlEvento As New Xml.XmlDocument
                xmlEvento.Load(ms)

                If xmlEvento.FirstChild.NodeType = Xml.XmlNodeType.XmlDeclaration Then
                    CType(xmlEvento.FirstChild, XmlDeclaration).Encoding = "UTF-8"
                End If

                'É preciso corrigir a assinatura pois á adicionado um atributo xmlns=""
                Dim ass As New Assinatura(_Certificado)
                ' Signs the first eventoMDFe with its infEvento. The serialized event must contain
                ' both elements or Item(0) returns Nothing.
                ass.AssinarNota(xmlEvento.GetElementsByTagName("eventoMDFe").Item(0), xmlEvento.GetElementsByTagName("infEvento").Item(0))

                If System.IO.File.Exists(caminhoSalvar) Then
                    System.IO.File.Delete(caminhoSalvar)
                End If

                Using txt As New FullEndingXmlTextWritter(caminhoSalvar, Encoding.UTF8)
                    xmlEvento.Save(txt)
                    txt.Close()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Envia um evento de MDFe.
        ''' </summary>
        ''' <param name="uf">Código do estado destino das MDFE.</param>
        ''' <param name="caminhoXml">Caminho do arquivo XML do evento que será enviado</param>
        ''' <param name="caminhoSalvar">Caminho absoluto de onde o XML de rtorno será salvo</param>
        ''' <returns>Objeto do tipo TProcEvento com o resultado do processamento</returns>
        Public Function EnviarEventoMDFe(ByVal uf As String, ByVal caminhoXml As String, ByVal caminhoSalvar As String)
            ' Declared without a return type, so the TProcEvento is returned as Object.
            Try
                'Verifica se o certificado está dentro do prazo de validade
                VerificaCertificado()

                Dim xml As New XmlDocument()
                xml.Load(caminhoXml)

                Dim recepcao As Object
                If _TipoAmbiente = Galnerel.NFe.MDFe.TAmb.Homologacao Then
                    recepcao = New MDFeRecepcaoEvento()
                    recepcao.mdfeCabecMsgValue = New wsMDFeRecepcaoEvento.mdfeCabecMsg
                    recepcao.Url = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeRecepcaoEvento/MDFeRecepcaoEvento.asmx" 'Necessario haja vista que a versao deste servico esta diferente das demais
                Else
                    ' Outside homologation, the proxy's built-in URL is used.
                    recepcao = New MDFeRecepcaoEvento()
                    recepcao.mdfeCabecMsgValue = New wsMDFeRecepcaoEvento.mdfeCabecMsg()
                End If

                recepcao.ClientCertificates.Add(_Certificado)
                ' uf is a String assigned to a late-bound header field, so a value that cannot
                ' convert fails only at run time.
                recepcao.mdfeCabecMsgValue.cUF = uf
                recepcao.mdfeCabecMsgValue.versaoDados = "1.00"
                recepcao.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap12

                Dim retorno = recepcao.mdfeRecepcaoEvento(xml)
                'Recuperando o retorno do WebService
                Dim retWS As XmlElement = CType(retorno, XmlElement)

                Dim doc As New XmlDocument()
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "UTF-8", ""))
                Dim procEventoMDFe As XmlNode = doc.CreateNode(XmlNodeType.Element, "procEventoMDFe", "http://www.portalfiscal.inf.br/mdfe")
                ' Drops only the explicit xmlns attribute. The element's namespace URI stays the
                ' same.
                retWS.RemoveAttribute("xmlns")

                ' The signed event is imported from the sent file, not re-serialized, so its
                ' signature is preserved.
                procEventoMDFe.AppendChild(doc.ImportNode(xml.GetElementsByTagName("eventoMDFe")(0), True))
                procEventoMDFe.AppendChild(doc.ImportNode(retWS, True))
                procEventoMDFe("eventoMDFe").RemoveAttribute("xmlns")

                doc.AppendChild(procEventoMDFe)
                doc.DocumentElement.SetAttribute("versao", "1.00")

                If System.IO.File.Exists(caminhoSalvar) Then
                    System.IO.File.Delete(caminhoSalvar)
                End If

                ' The composed procEventoMDFe is saved before deserializing, so the file exists
                ' even if deserialization fails.
                doc.Save(caminhoSalvar)

                'Desserializando o resultado obtido
                Return CType(New XmlSerializer(GetType(TProcEvento)).Deserialize(New XmlNodeReader(doc)), TProcEvento)

            Catch ex As Exception
                Throw ex
            End Try

        End Function
        ''' <summary>
        ''' Somente para testes
        ''' </summary>
        ''' <param name="caminhoEvento">evento</param>
        ''' <param name="caminhoRetorno">retorno</param>
        ''' <param name="caminhoProcEvento">procEvento</param>
        Public Function testar(ByVal caminhoEvento As String, ByVal caminhoRetorno As String, ByVal caminhoProcEvento As String)
            ' Repeats the procEventoMDFe assembly of EnviarEventoMDFe from files instead of a
            ' service call.
            Dim xml As New XmlDocument()
            Dim retWS As New XmlDocument()
            xml.Load(caminhoEvento)
            retWS.Load(caminhoRetorno)
            ' The cast throws unless the first node of caminhoRetorno is the response element. A leading XML
            ' declaration makes it fail.
            Dim retorno As XmlElement = CType(retWS.ChildNodes(0), XmlElement)

            Dim doc As New XmlDocument()

            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "UTF-8", ""))
            Dim procEventoMDFe As XmlNode = doc.CreateNode(XmlNodeType.Element, "procEventoMDFe", "http://www.portalfiscal.inf.br/mdfe")

            retorno.RemoveAttribute("xmlns")

            procEventoMDFe.AppendChild(doc.ImportNode(xml.GetElementsByTagName("eventoMDFe")(0), True))
            procEventoMDFe.AppendChild(doc.ImportNode(retorno, True))
            procEventoMDFe("eventoMDFe").RemoveAttribute("xmlns")
            doc.AppendChild(procEventoMDFe)

            doc.DocumentElement.SetAttribute("versao", "1.00")

            If System.IO.File.Exists(caminhoProcEvento) Then
                System.IO.File.Delete(caminhoProcEvento)
            End If

            doc.Save(caminhoProcEvento)

            Dim xsE As New XmlSerializer(GetType(TProcEvento))
            Return xsE.Deserialize(New XmlNodeReader(doc))

        End Function

    End Class
End Namespace
