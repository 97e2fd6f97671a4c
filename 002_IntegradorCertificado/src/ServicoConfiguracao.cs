using System;
using System.IO;
using System.Xml;
using System.Collections.Generic;
using System.Windows.Forms;

/// <summary>
/// Serviço para leitura e gravação da configuração de usuário e dos certificados.
/// </summary>
public class ServicoConfiguracao
{
    /// <summary>
    /// Desassocia um certificado digital a um CPF/CNPJ.
    /// </summary>
    /// <param name="cpfCnpj"></param>
    public static bool RemoverUtilizador(string cpfCnpj)
    {
        if (Globais.Utilizadores != null)
        {
            if (Globais.Utilizadores.Exists(x => x.CpfCnpj.Equals(cpfCnpj)))
            {
                // RemoveAll drops every entry with this CPF/CNPJ, not just the first one.
                Globais.Utilizadores.RemoveAll(x => x.CpfCnpj.Equals(cpfCnpj));

                // The file is rewritten only when something was actually removed.
                SalvarUtilizadores();

                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Adiciona um novo utilizador a consulta de sua NFe.
    /// </summary>
    /// <param name="utilizador"></param>
    /// <returns>Verdadeiro quando o usuário for adicionado com sucesso.</returns>
    public static bool AdicionarUtilizador(Utilizador utilizador)
    {
        if (Globais.Utilizadores == null)
        {
            Globais.Utilizadores = new List<Utilizador>();
        }
        else //Verificar se já foi fornecido um certificado para este CPF/CNPJ.
        {
            foreach (Utilizador u in Globais.Utilizadores)
            {
                // The CPF/CNPJ comparison is exact, so the same number stored with different
                // formatting counts as a different utilizador.
                if (u.CpfCnpj.Equals(utilizador.CpfCnpj))
                {
                    // Duplicates are rejected rather than replaced, so the first entry read from
                    // the file wins.
                    return false;
                }
            }
        }

        // Only the list in memory changes here; callers must call SalvarUtilizadores to persist
        // it.
        Globais.Utilizadores.Add(utilizador);

        return true;
    }

    /// <summary>
    /// Salva no diretório compartilhado o arquivo de configuração referente aos utilizados com um certificado digital associado.
    /// </summary>
    public static void SalvarUtilizadores()
    {
        try
        {
            XmlDocument doc = new XmlDocument();

            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", "yes"));
            doc.AppendChild(doc.CreateNode(XmlNodeType.Element, "utilizadores", null));

            foreach (Utilizador u in Globais.Utilizadores)
            {
                XmlNode noUtilizador = doc.CreateNode(XmlNodeType.Element, "utilizador", null);

                noUtilizador.AppendChild(doc.CreateNode(XmlNodeType.Element, "cpfCnpj", null));
                noUtilizador["cpfCnpj"].InnerText = u.CpfCnpj;

                noUtilizador.AppendChild(doc.CreateNode(XmlNodeType.Element, "chave", null));
                noUtilizador["chave"].InnerText = u.ChaveIntegrador;

                noUtilizador.AppendChild(doc.CreateNode(XmlNodeType.Element, "serialCertificado", null));
                noUtilizador["serialCertificado"].InnerText = u.SerialCertificado;

                noUtilizador.AppendChild(doc.CreateNode(XmlNodeType.Element, "nomeCertificado", null));
                noUtilizador["nomeCertificado"].InnerText = u.NomeCertificado;

                noUtilizador.AppendChild(doc.CreateNode(XmlNodeType.Element, "dataHoraVencimento", null));
                // Read back with DateTime.Parse, so the round trip depends on the current culture
                // reading dd/MM; the year has four digits, as a two-digit 30 would read as 1930.
                noUtilizador["dataHoraVencimento"].InnerText = u.DataHoraVencimento.ToString("dd/MM/yyyy HH:mm:ss");

                doc.DocumentElement.AppendChild(noUtilizador);
            }

            // The relative file name resolves against the process's current directory.
            doc.Save(Globais.ArquivoUtilizadores);
        }
        catch (Exception ex)
        {
            ServicoLog.GravarLog("Falha ao salvar os utilizadores.", null, ex);

            // Logs first and then rethrows, so the caller still sees the failure.
            throw ex;
        }
    }

    /// <summary>
    /// Verifica se a leitura do arquivo de configuração onde contém os CPFs/CNPJs associados a algum certificado foi feita com sucesso.
    /// </summary>
    public static void CarregarUtilizadores()
    {
        try
        {
            // A read error shows a warning; the check below then tells whether any utilizador was
            // loaded.
            LerConfiguracaoUtilizadores();
        }
        catch (Exception ex)
        {
            MessageBox.Show("Não foi possível ler a configuração de utilizadores." + Environment.NewLine +
                           "Motivo: " + ex.Message + Environment.NewLine, "ALERTA", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        if (!Globais.ConfiguracaoUtilizadoresOk)
        {
            MessageBox.Show("Nenhum utilizador configurado por enquanto.", "Informação", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }

    /// <summary>
    /// Lê a configuração, do diretório compartilhado, dos CPFs/CNPJsassociados a um certificado digital.
    /// </summary>
    private static void LerConfiguracaoUtilizadores()
    {
        StreamReader reader = null;

        try
        {
            //Abre o arquivo de configuração e o processa.
            reader = new StreamReader(Globais.ArquivoUtilizadores);

            XmlDocument doc = new XmlDocument();
            // Setting XmlResolver to null stops external entities and DTDs from being fetched
            // while the file is parsed.
            doc.XmlResolver = null;
            doc.LoadXml(reader.ReadToEnd());

            //Recupera os utilizadores.
            XmlNodeList nodeUtilizadores = doc.GetElementsByTagName("utilizador");

            if (nodeUtilizadores != null)
            {
                //Processa cada utilizador.
                foreach (XmlNode nodeUtilizador in nodeUtilizadores)
                {
                    Utilizador utilizador = new Utilizador();

                    try
                    {
                        // A missing element makes the indexer return null, and the InnerText
                        // access on it throws.
                        utilizador.CpfCnpj = nodeUtilizador["cpfCnpj"].InnerText;
                        utilizador.ChaveIntegrador = nodeUtilizador["chave"].InnerText;
                        utilizador.SerialCertificado = nodeUtilizador["serialCertificado"].InnerText;
                        utilizador.NomeCertificado = nodeUtilizador["nomeCertificado"].InnerText;
                        // A date that fails to parse also throws, and this aborts the whole read.
                        utilizador.DataHoraVencimento = DateTime.Parse(nodeUtilizador["dataHoraVencimento"].InnerText);
                    }
                    catch (Exception ex)
                    {
                        //Utilizador não foi lido corretamente. Interrompe a leitura.
                        throw new Exception(ex.Message, ex);
                    }

                    // Entries read before a failure remain in Globais.Utilizadores, so a read that
                    // breaks part-way leaves a partial list.
                    AdicionarUtilizador(utilizador);
                }
            }
        }
        catch (Exception ex)
        {
            throw ex;
        }
        finally
        {
            if (reader != null)
            {
                reader.Close();
                reader.DiscardBufferedData();
                reader.Dispose();
            }
        }
    }
}
