Namespace Servicos
''' <summary>
''' O certificado não foi fornecido para assinar os dados!
''' </summary>
Public Class CertificadoNaoFornecidoException
    Inherits Exception
    ''' <summary>
    ''' The message is fixed, so callers cannot attach detail or an inner exception.
    ''' </summary>
    Public Sub New()
        MyBase.New("Nenhum certificado foi fornecido.")
    End Sub
End Class

''' <summary>
''' O certificado não possui chave privada!
''' </summary>
Public Class CertificadoSemChavePrivadaException
    Inherits Exception
    Public Sub New()
        MyBase.New("O certificado não possui chave privada.")
    End Sub
End Class

''' <summary>
''' O certificado não está dentro do prazo de validade!
''' </summary>
Public Class CertificadoNaoVigenteException
    Inherits Exception
    Public Sub New()
        MyBase.New("O certificado não está vigente.")
    End Sub
End Class

''' <summary>
''' O certificado está vencido!
''' </summary>
Public Class CertificadoExpiradoException
    Inherits Exception
    ''' <summary>
    ''' DownloadNota and Envio throw Core.CertificadoExpiradoException, not this class.
    ''' </summary>
    Public Sub New()
        MyBase.New("O certificado está vencido.")
    End Sub
End Class
End Namespace
