using System;

/// <summary>
/// Serviço base para manipulação de textos.
/// </summary>
public class ServicoTexto
{
    /// <summary>
    /// Retorna CPF ou CNPJ, dependendo do documento recebido.
    /// </summary>
    /// <param name="cpfCnpj"></param>
    /// <returns>"CPF" ou "CNPJ".</returns>
    public static string DescricaoCpfCnpj(string cpfCnpj)
    {
        // Only a 14-character value counts as a CNPJ; every other length, formatted or empty,
        // reports "CPF".
        return cpfCnpj.Length != 14 ? "CPF" : "CNPJ";
    }

    /// <summary>
    /// Converte datetime para o formato yyyy-MM-dd HH:mm:ss.
    /// </summary>
    /// <param name="dt">DateTime a ser convertido.</param>
    public static string DataHoraToYYYYMMddHHmmss(DateTime dt)
    {
        return dt.ToString("yyyy-MM-dd HH:mm:ss");
    }

    /// <summary>
    /// Converte datetime para o formato HHmmssfff.
    /// </summary>
    /// <param name="dt">DateTime a ser convertido.</param>
    public static string DataHoraToHHmmssfff(DateTime dt)
    {
        // No separators and three millisecond digits, e.g. 14:05:09.123 gives "140509123".
        return dt.ToString("HHmmssfff");
    }

    /// <summary>
    /// Converte datetime para o formato yyMMdd.
    /// </summary>
    /// <param name="dt">DateTime a ser convertido.</param>
    public static string DataHoraToYYMMdd(DateTime dt)
    {
        return dt.ToString("yyMMdd");
    }

    /// <summary>
    /// Converte datetime para o formato dd/MM/yy HH:mm:ss.
    /// </summary>
    /// <param name="dt">DateTime a ser convertido.</param>
    public static string DataHoraToddMMYYHHmmss(DateTime dt)
    {
        return dt.ToString("dd/MM/yy HH:mm:ss");
    }
}
