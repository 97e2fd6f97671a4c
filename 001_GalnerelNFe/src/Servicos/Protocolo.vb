Imports System.Security.Cryptography.X509Certificates
Imports Galnerel.NFe.Core
Imports Galnerel.NFe.NotaProcessada
Imports System.IO
Imports System.Xml.Serialization

Namespace Servicos
''' <summary>
''' Archives an NF-e together with its authorization protocol as an NFeProcessada document.
''' </summary>
Public Class Protocolo

    Private _Certificado As X509Certificate2
    Private _TipoAmbiente As TipoAmbiente

    ''' <summary>
    ''' Without a certificate, both SalvarProtocoloENota overloads throw ArgumentException from
    ''' VerificaCertificado.
    ''' </summary>
    Public Sub New(ByVal tipoAmbiente As TipoAmbiente)
        _TipoAmbiente = tipoAmbiente
    End Sub

    Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByVal certificado As X509Certificate2)
        _TipoAmbiente = tipoAmbiente
        _Certificado = certificado
    End Sub

    Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByVal caminhoCertificado As String, ByVal senha As String)
        _TipoAmbiente = tipoAmbiente
        ' MachineKeySet keeps the private key in the machine key store rather than the user
        ' profile.
        _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
    End Sub

    Private Sub VerificaCertificado()
        'Checa se o certificado foi carregado
        If _Certificado Is Nothing Then
            Throw New System.ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
        End If
        'Checa se a chave privada do certificado está disponível
        If Not _Certificado.HasPrivateKey Then
            Throw New CertificadoInvalidoException
        End If
        'Checa o prazo de validade do certificado.
        If (_Certificado.NotAfter < Date.Now) Or (_Certificado.NotBefore > Date.Now) Then
            Throw New CertificadoExpiradoException
        End If
    End Sub

    ''' <summary>
    ''' Gera um XML com a nota processada e o protocolo de recebimento. Este documento não é cobrado pelos Sefazs mas é recomendado o arquivamento.
    ''' </summary>
    ''' <param name="nota">O xml da nota à ser processada</param>
    ''' <param name="localSalvar">caminho completo onde deve ser salvo o xml</param>
    Public Sub SalvarProtocoloENota(ByVal protocolo As Galnerel.NFe.Core.ProtocoloNFe, ByVal nota As NotaFiscalEletronica, ByVal localSalvar As String)

        'Primeiro verifica se o certificado será vaálido. O arquivo não é cobrado mas é útil para refazer o protocolo em caso de perda.
        VerificaCertificado()

        ' FileMode.OpenOrCreate does not truncate. Without this delete, a shorter output would
        ' leave bytes from the old file at the end.
        If System.IO.File.Exists(localSalvar) Then
            System.IO.File.Delete(localSalvar)
        End If

        Dim nfeProc As New NotaProcessada.NFeProcessada
        ' NF-e layout version, unlike the "1.00" used for MDF-e.
        nfeProc.versao = "4.00"

        'Atribui os valores
        nfeProc.protNFe = protocolo
        nfeProc.NFe = nota

        Dim xsE As New XmlSerializer(GetType(NotaProcessada.NFeProcessada))

        'Salvando o arquivo
        Using txt As New FileStream(localSalvar, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            Dim nsE As New XmlSerializerNamespaces
            ' Makes the nfe namespace the default, so the elements are written without a prefix.
            nsE.Add("", "http://www.portalfiscal.inf.br/nfe")
            xsE.Serialize(txt, nfeProc, nsE)
            txt.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Gera um XML com a nota processada e o protocolo de recebimento. Este documento não é cobrado pelos Sefazs mas é recomendado o arquivamento.
    ''' </summary>
    ''' <param name="caminhoNota">O local do arquivo xml que reprsenta a nota</param>
    ''' <param name="localSalvar">O local onde desejas salvar o documento processado.</param>
    Public Sub SalvarProtocoloENota(ByVal protocolo As Galnerel.NFe.Core.ProtocoloNFe, ByVal caminhoNota As String, ByVal localSalvar As String)

        'Primeiro verifica se o certificado será vaálido. O arquivo não é cobrado mas é útil para refazer o protocolo em caso de perda.
        VerificaCertificado()

        If System.IO.File.Exists(localSalvar) Then
            System.IO.File.Delete(localSalvar)
        End If

        Dim nfeProc As New NotaProcessada.NFeProcessada
        nfeProc.versao = "4.00"

        'Atribui os valores
        nfeProc.protNFe = protocolo
        nfeProc.NFe = Leitura.LerNotaEnvio(caminhoNota)

        Dim xsE As New XmlSerializer(GetType(NotaProcessada.NFeProcessada))

        'Salvando o arquivo
        Using txt As New FileStream(localSalvar, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            Dim sw As Xml.XmlWriterSettings = New Xml.XmlWriterSettings()
            ' Unlike the other overload, which serializes straight to the stream, this writer adds
            ' no indentation whitespace.
            sw.Indent = False

            Using fsw As Xml.XmlWriter = Xml.XmlWriter.Create(txt, sw)
                Dim nsE As New XmlSerializerNamespaces
                nsE.Add("", "http://www.portalfiscal.inf.br/nfe")
                xsE.Serialize(fsw, nfeProc, nsE)
                fsw.Close()
            End Using


        End Using

    End Sub

End Class
End Namespace
