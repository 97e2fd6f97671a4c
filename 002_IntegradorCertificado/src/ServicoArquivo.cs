/*
 * Saves a request result as an XML file in a folder tree under the configured files directory,
 * creating missing folders first.
 */
using System;
using System.IO;
using System.Xml;

public class ServicoArquivo
{
    public static void SalvarXml(ref string cpfCnpj, ref string xml, string dir)
    {
        try
        {
            var doc = new XmlDocument();
            // Parsing first means malformed XML is logged and no file is written.
            doc.LoadXml(xml);

            // Path is base/cpfCnpj/dir/yyMM/HHmmssfff.xml: one folder per month, files named by
            // the time to the millisecond.
            var diretorio = Path.Combine(IntegradorCertificado.Properties.Settings.Default.diretorioArquivos, cpfCnpj, dir, DateTime.Now.ToString("yyMM"), DateTime.Now.ToString("HHmmssfff") + ".xml");
            VerificarCriarDiretorio(diretorio);

            doc.Save(diretorio);
        }
        catch (Exception e)
        {
            ServicoLog.GravarLog("Não foi possível salvar o arquivo xml do resultado da solicitação.", cpfCnpj, e, true);
        }
    }

    public static void VerificarCriarDiretorio(string caminho)
    {
        // Creates only the parent folder of the file path; CreateDirectory also builds any missing
        // intermediate folders.
        if (!Directory.Exists(System.IO.Path.GetDirectoryName(caminho)))
        {
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(caminho));
        }
    }

}
