using System;

/// <summary>
/// Esta classe armazena os dados básicos de um utilizador.
/// </summary>
public class Utilizador
{
    /// <summary>
    /// CPF ou CNPJ que fará as consultas automáticas.
    /// </summary>
    public string CpfCnpj;

    /// <summary>
    /// Chave de integração que será enviada para o WEBSERVICE de controle por este CPF/CNPJ.
    /// </summary>
    public string ChaveIntegrador;

    /// <summary>
    /// Número de série do certificado digital a usar para consulta a SEFAZ.
    /// </summary>
    public string SerialCertificado;

    /// <summary>
    /// Nome do certificado digital localizado dentro do repositório do certificado digital (repositório do Windows).
    /// </summary>
    public string NomeCertificado;

    /// <summary>
    /// Data e hora que da expiração do certificado digital.
    /// </summary>
    public DateTime DataHoraVencimento;

    /// <summary>
    /// Construtor da classe.
    /// </summary>
    public Utilizador()
    {
        // NomeCertificado stays null and DataHoraVencimento stays DateTime.MinValue unless they
        // are set.
        this.CpfCnpj = string.Empty;
        this.ChaveIntegrador = string.Empty;
        this.SerialCertificado = string.Empty;
    }
}
