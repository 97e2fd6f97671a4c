' Builds NF-e batch XML files from a note object. The note is serialized inside a batch that holds
' one note and has version "4.00", and the output uses the portal fiscal namespace.
' GerarNotaAssinar also signs the file with the certificate given to a constructor, after
' VerificaCertificado accepts it. GerarQRCodeXML then reopens a file that is already signed,
' because it reads DigestValue and places the QR code supplement before Signature. Each public
' method writes its result to the path in caminhoSalvar.
Imports Galnerel.NFe.Envio
Imports Galnerel.NFe.Core
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO

Namespace Servicos
    Public Class GeracaoNota
        ' <summary>
        ' Certificado que será utilizado
        ' </summary>
        Private _Certificado As X509Certificate2

        ' <summary>
        ' Tipo do ambiente de envio
        ' </summary>
        Private _TipoAmbiente As TipoAmbiente

        ' <summary>
        ' Construtor, sem certificado digital
        ' </summary>
        ' <param name="tipoAmbiente">Tipo do ambiente homologação ou produção</param>
        Public Sub New(ByVal tipoAmbiente As TipoAmbiente)
            _TipoAmbiente = tipoAmbiente
        End Sub

        ' <summary>
        ' Construtor, com certificado digital
        ' </summary>
        ' <param name="tipoAmbiente">Tipo do ambiente homologação ou produção</param>
        ' <param name="certificado">Certificado que será usado na comunicação, já deverá estar carregado nas propriedades do objeto</param>
        Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByVal certificado As X509Certificate2)
            _TipoAmbiente = tipoAmbiente
            _Certificado = certificado
        End Sub

        ' <summary>
        ' Construtor, com certificado digital
        ' </summary>
        ' <param name="tipoAmbiente">Tipo do ambiente homologação ou produção</param>
        ' <param name="caminhoCertificado">Caminho do certificado que será usado na comunicação</param>
        ' <param name="senha">Senha do certificado que será usado na comunicação</param>
        Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByVal caminhoCertificado As String, ByVal senha As String)
            _TipoAmbiente = tipoAmbiente
            ' MachineKeySet keeps the private key in the machine key store rather than the user
            ' profile; a wrong path or password makes this constructor throw.
            _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
        End Sub

        ''' <summary>
        ''' The Nothing check runs first so the later checks never touch a null certificate; a
        ''' certificate without a private key cannot sign, and the validity window is compared with
        ''' local time, so a NotAfter of yesterday raises CertificadoExpiradoException.
        ''' </summary>
        Private Sub VerificaCertificado()
            If _Certificado Is Nothing Then
                Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
            End If
            If Not _Certificado.HasPrivateKey Then
                Throw New CertificadoInvalidoException
            End If
            If _Certificado.NotAfter < DateTime.Now Or _Certificado.NotBefore > DateTime.Now Then
                Throw New CertificadoExpiradoException
            End If
        End Sub

        ' <summary>
        ' Método para gerar aquivo de notas
        ' </summary>
        ' <param name="idLote">Código do lote da nota a ser enviado para o webservice</param>
        ' <param name="notaEletronica">Objeto nota eletrônica</param>
        ' <param name="caminhoSalvar">Caminho onde será salvo o arquivo</param>
        Public Sub GerarNota(ByVal idLote As Integer, ByVal notaEletronica As NotaFiscalEletronica, ByVal caminhoSalvar As String)
            ' FileMode.OpenOrCreate below does not truncate, so without this delete a shorter new
            ' XML would leave trailing bytes of an older, longer file.
            If File.Exists(caminhoSalvar) Then
                File.Delete(caminhoSalvar)
            End If

            Dim xmlEnvio As XmlSerializer

            xmlEnvio = New XmlSerializer(GetType(EnvioNFe))

            Dim enviNfe As New EnvioNFe
            ' Upper bound 0, so the batch always carries exactly one note.
            Dim notas(0) As NotaFiscalEletronica

            notas(0) = notaEletronica

            enviNfe.idLote = CStr(idLote)
            enviNfe.versao = "4.00"
            enviNfe.NFe = notas

            Using sw As New StreamWriter(File.Open(caminhoSalvar, FileMode.OpenOrCreate, FileAccess.ReadWrite))
                Dim ns As New XmlSerializerNamespaces
                ' Maps the portal namespace to the empty prefix, so the serializer writes it as
                ' the default xmlns instead of a generated prefix.
                ns.Add("", "http://www.portalfiscal.inf.br/nfe")
                xmlEnvio.Serialize(sw, enviNfe, ns)
                sw.Close()
            End Using

        End Sub


        ' <summary>
        ' Método para gerar aquivo de notas e Assinar
        ' </summary>
        ' <param name="idLote">Código do lote da nota a ser enviado para o webservice</param>
        ' <param name="notaEletronica">Objeto nota eletrônica</param>
        ' <param name="caminhoSalvar">Caminho onde será salvo o arquivo</param>
        Public Sub GerarNotaAssinar(ByVal idLote As Integer, ByVal notaEletronica As NotaFiscalEletronica, ByVal caminhoSalvar As String)
            VerificaCertificado()

            If File.Exists(caminhoSalvar) Then
                File.Delete(caminhoSalvar)
            End If

            Dim xmlEnvio As XmlSerializer

            xmlEnvio = New XmlSerializer(GetType(EnvioNFe))

            Dim enviNfe As New EnvioNFe
            Dim notas(0) As NotaFiscalEletronica

            notas(0) = notaEletronica

            enviNfe.idLote = CStr(idLote)
            enviNfe.versao = "4.00"
            enviNfe.NFe = notas

            ' Serializes to memory first so the document can be edited before anything is written
            ' to disk.
            Dim stream As New MemoryStream

            Dim ns As New XmlSerializerNamespaces
            ns.Add("", "http://www.portalfiscal.inf.br/nfe")
            xmlEnvio.Serialize(stream, enviNfe, ns)

            ' Rewinds the stream; without it Load would start at the end of the serialized data
            ' and find no root element.
            stream.Position = 0
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(stream)

            ' Gives every NFe element its own xmlns attribute, so the NFe subtree that gets signed
            ' declares its namespace itself.
            Dim nodes As XmlNodeList = xmlDoc.GetElementsByTagName("NFe")

            For Each no As XmlNode In nodes
                Dim attr As XmlAttribute = xmlDoc.CreateAttribute("xmlns")
                attr.Value = "http://www.portalfiscal.inf.br/nfe"
                no.Attributes.Append(attr)
            Next

            Using sw As New FullEndingXmlTextWritter(caminhoSalvar, System.Text.Encoding.UTF8)
                xmlDoc.Save(sw)
                sw.Close()
            End Using

            ' Reloads the file just written, so the signature is computed over the document as
            ' FullEndingXmlTextWritter saved it.
            Dim doc As New XmlDocument
            doc.Load(caminhoSalvar)
            ' Forces the declaration's encoding label to "UTF-8" before the signed document is
            ' saved again.
            If doc.FirstChild.NodeType = XmlNodeType.XmlDeclaration Then
                CType(doc.FirstChild, XmlDeclaration).Encoding = "UTF-8"
            End If

            Dim assinatura As New Assinatura(_Certificado)
            ' Only the first NFe and first infNFe are passed, which matches the single note placed
            ' in the batch above.
            assinatura.AssinarNota(doc.GetElementsByTagName("NFe").Item(0), _
                                   doc.GetElementsByTagName("infNFe").Item(0))

            ' Overwrites the unsigned file with the signed document.
            Using sw As New FullEndingXmlTextWritter(caminhoSalvar, System.Text.Encoding.UTF8)
                doc.Save(sw)
                sw.Close()
            End Using
        End Sub

        ' <summary>
        ' Método para gerar e salvar o XML contendo o QRCode para NFCe
        ' </summary>
        ' <param name="notaEletronica">Objeto nota eletrônica</param>
        ' <param name="caminhoSalvar">Caminho onde será salvo o arquivo</param>
        Public Sub GerarQRCodeXML(ByVal notaEletronica As NotaFiscalEletronica, ByVal caminhoSalvar As String, ByVal isHomologacao As Boolean, ByVal siglaEstado As Int32, ByVal CodigoSegurancaNFCeHomologacao As String, ByVal CodigoSegurancaNFCeProducao As String, ByVal identificacaoCSCHom As Int32, ByVal identificacaoCSCProd As Int32)
            Dim doc As New XmlDocument
            doc.Load(caminhoSalvar)
            ' Item(0) is Nothing when the file has no DigestValue, so calling this on an unsigned
            ' file throws here.
            Dim digestValue As String = doc.GetElementsByTagName("DigestValue").Item(0).InnerText
            Dim textoQRCode As String = GerarQrCode(notaEletronica, isHomologacao, CType(siglaEstado, SiglaUf), CodigoSegurancaNFCeHomologacao, CodigoSegurancaNFCeProducao, identificacaoCSCHom, identificacaoCSCProd)

            Dim cdataSection As XmlCDataSection = doc.CreateCDataSection(textoQRCode)
            ' The new elements take the root's namespace URI so they are not written with an empty
            ' xmlns.
            Dim infNFeSuppl As XmlElement = doc.CreateElement("infNFeSupl", doc.DocumentElement.NamespaceURI)
            Dim qrCode As XmlElement = doc.CreateElement("qrCode", doc.DocumentElement.NamespaceURI)
            Dim urlChave As XmlElement = doc.CreateElement("urlChave", doc.DocumentElement.NamespaceURI)

            urlChave.InnerText = UrlConsultaNFCe.UrlConsulta(CType(siglaEstado, SiglaUf), isHomologacao)

            qrCode.AppendChild(cdataSection)
            infNFeSuppl.AppendChild(qrCode)
            infNFeSuppl.AppendChild(urlChave)

            Dim nfe As XmlNode = doc.GetElementsByTagName("NFe").Item(0)
            Dim sig As XmlNode = doc.GetElementsByTagName("Signature").Item(0)
            ' Places infNFeSupl inside NFe, just before Signature; Signature must be a child of
            ' this NFe for InsertBefore to accept it.
            nfe.InsertBefore(infNFeSuppl, sig)

            Using sw As New FullEndingXmlTextWritter(caminhoSalvar, System.Text.Encoding.UTF8)
                doc.Save(sw)
                sw.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Builds the query as key|2|tpAmb|CSC id. The hash is the uppercase SHA-1 of the
        ''' uppercased query followed by the CSC. For example, with Id "NFe123", tpAmb converting to
        ''' 2, CSC id 1 and CSC "abc", the query is "123|2|2|1", the hashed text is "123|2|2|1ABC",
        ''' and the result is "&lt;url&gt;?p=123|2|2|1|&lt;40 uppercase hex digits&gt;".
        ''' </summary>
        Private Function GerarQrCode(ByVal nfe As NotaFiscalEletronica, ByVal isHomologacao As Boolean, ByVal siglaEstado As SiglaUf, ByVal CodigoSegurancaNFCeHomologacao As String, ByVal CodigoSegurancaNFCeProducao As String, ByVal identificacaoCSCHom As Integer, ByVal identificacaoCSCProd As Integer) As String
            Dim url As String = UrlConsultaNFCe.UrlQRCode(siglaEstado, isHomologacao)
            Dim texto As String = ""
            Dim query As String = ""

            ' Replace removes every occurrence of "NFe" from the Id, not only the leading one.
            query = String.Format("{0}|{1}|{2}|{3}", _
                                nfe.InformacoesNfe.Id.Replace("NFe", ""), _
                                2, _
                                CInt(nfe.InformacoesNfe.ide.tpAmb), _
                                If(isHomologacao, identificacaoCSCHom, identificacaoCSCProd))

            texto = String.Format("{0}{1}", _
                                query, _
                                If(isHomologacao, CodigoSegurancaNFCeHomologacao, CodigoSegurancaNFCeProducao)).ToUpper()

            Dim hash As String = getSHA1Hash(texto).ToUpper()

            url = String.Format("{0}?p={1}|{2}", url, query, hash)

            Return url
        End Function

        ''' <summary>
        ''' Asc returns the character's code in the current ANSI code page, written as lowercase hex
        ''' with at least two digits; "AB" becomes "4142".
        ''' </summary>
        Public Function StringToHex(ByVal text As String) As String
            Dim hex As String = ""
            For i As Int32 = 0 To text.Length - 1
                hex += Asc(text.Substring(i, 1)).ToString("x2")
            Next
            Return hex
        End Function

        ''' <summary>
        ''' ASCII encoding turns any non-ASCII character into '?' before hashing. The result is
        ''' always 40 lowercase hex characters, which GerarQrCode uppercases.
        ''' </summary>
        Public Function getSHA1Hash(ByVal strToHash As String) As String
            Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider()
            Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)
            bytesToHash = sha1Obj.ComputeHash(bytesToHash)
            Dim strResult As String = ""
            For Each b As Byte In bytesToHash
                strResult += b.ToString("x2")
            Next
            Return strResult
        End Function

        ''' <summary>
        ''' Serializes the note alone, without the batch wrapper and without a namespace map, then
        ''' writes it through the same XmlDocument and FullEndingXmlTextWritter path as the signing
        ''' method.
        ''' </summary>
        Public Sub SalvarXML(ByVal idLote As Integer, ByVal notaEletronica As NotaFiscalEletronica, ByVal caminhoSalvar As String)
            Dim xmlEnvio As XmlSerializer

            xmlEnvio = New XmlSerializer(GetType(NotaFiscalEletronica))

            Dim stream As New MemoryStream

            xmlEnvio.Serialize(stream, notaEletronica)

            ' Rewinds the stream so Load reads the serialized note from its first byte.
            stream.Position = 0

            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(stream)

            Using sw As New FullEndingXmlTextWritter(caminhoSalvar, System.Text.Encoding.UTF8)
                xmlDoc.Save(sw)
                sw.Close()
            End Using

        End Sub
    End Class
End Namespace
