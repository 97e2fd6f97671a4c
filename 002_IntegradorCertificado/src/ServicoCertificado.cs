using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Security.Cryptography.X509Certificates;

/// <summary>
/// Carrega os certificados do repositório da Microsoft.
/// </summary>
public class ServicoCertificado
{
    /// <summary>
    /// Carrega os certificados do repositório da Microsoft.
    /// </summary>
    public static void CarregarCertificados()
    {
        // Any failure opening the current-user store aborts the whole load, so the machine store
        // is never tried on its own.
        try
        {
            X509Store store = new X509Store(StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly); //Abre o repositório no modo de leitura.

           // The collection comes straight from the current-user store, and the machine
           // certificates are appended to it below.
           Globais.CertificadosDisponiveis = store.Certificates;

            try
            {
                // The machine store is optional; if it fails, the user is asked whether to carry
                // on with only the current-user certificates.
                store = new X509Store(StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadOnly); //Abre o repositório no modo de leitura.
                Globais.CertificadosDisponiveis.AddRange(store.Certificates);
            }
            catch (Exception ex)
            {
                //Verifica se o usuário deseja continuar apenas com os certificados que estão instalados para o usuário atual.

                if (MessageBox.Show( "Não foi possível carregar a lista de certificados do repositório do computador." + Environment.NewLine +
                                "Apenas os certificados instalados para o usuário atual estão disponíveis."+ Environment.NewLine +
                                "Detalhes: " + ex.Message + Environment.NewLine + "Deseja continuar?", "CONFIRMAÇÃO", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    // A null collection here makes the check below end the process without the "no
                    // certificate found" message.
                    Globais.CertificadosDisponiveis = null;
                }
            }
        }
        catch (Exception ex)
        {
            MessageBox.Show("Não foi possível carregar a lista de certificados. Não é possível continuar." + Environment.NewLine +
                                "Detalhes: " + ex.Message + Environment.NewLine + "Para obter mais informações e investigar o problema, contate o suporte!");
           Globais.CertificadosDisponiveis = null;
        }

        // A null collection means an earlier failure was already reported, so only an empty one
        // gets its own message before exiting.
        if (Globais.CertificadosDisponiveis == null || Globais.CertificadosDisponiveis.Count == 0)
        {
            if (Globais.CertificadosDisponiveis != null && Globais.CertificadosDisponiveis.Count == 0)
            {
                MessageBox.Show("Nenhum certificado foi encontrado. Insira ou instale o certificado desejado e rode a aplicação novamente!");
            }

            Environment.Exit(Globais.SaidaErro); //Saída com erro genérico.
        }
    }

    /// <summary>
    /// Retorna um certificado digital selecionado, se existir.
    /// </summary>
    /// <param name="serial"></param>
    /// <returns></returns>
    public static X509Certificate2 SelecionarCertificado(string serial)
    {
        if (Globais.CertificadosDisponiveis != null)
        {
            foreach (X509Certificate2 certificado in Globais.CertificadosDisponiveis)
            {
               // The serial must match exactly, case included, because Equals is an ordinal,
               // case-sensitive comparison.
               if (certificado.SerialNumber.Equals(serial))
               {
                    return certificado;
               }
            }
        }

        // Returns null when the collection was never loaded or no serial matches.
        return null;
    }
}
