// Stand-in do serviço web de integração do fabricante (WsIntegracaoCertificado.RecepcaoPedido, SOAP 1.1,
// operação ReceberPedido, namespace http://dfe-storage.example/). Dados em <dir>:
//   clientes.txt                      CPFCNPJ;CHAVE por linha (# e linhas vazias ignoradas), relido a cada pedido
//   solicitacoes/<cpfCnpj>/*.xml      solicitações pendentes (raiz IntegradorSolicitacao), entregues em ordem de nome
//   entregues/<cpfCnpj>/              para onde vai cada solicitação entregue
//   respostas/<Id>.xml                a última resposta recebida para a solicitação Id
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;

namespace Standins
{
    public static class ServidorIntegracao
    {
        const string Ns = "http://dfe-storage.example/";
        static readonly object Trava = new object();
        static readonly Dictionary<int, string> Descricoes = new Dictionary<int, string>
        {
            [1] = "Pedido atendido e processado com sucesso.",
            [2] = "Solicitação pendente localizada.",
            [3] = "Não há solicitação pendente.",
            [6] = "A mensagem está incompleta ou é inválida (informar CPF/CNPJ, chave de uso, tipo do pedido e a mensagem de dados).",
            [9] = "CPF/CNPJ não configurado para uso de certificado remoto.",
            [11] = "Chave de uso incorreta.",
        };

        public static HttpListener Iniciar(int porta, string diretorio) =>
            Programa.Escutar(porta, "text/xml; charset=utf-8", corpo => Responder(corpo, diretorio), null);

        static string Responder(byte[] corpo, string dir)
        {
            XmlElement pedido = null;
            try
            {
                var doc = new XmlDocument();
                doc.Load(new MemoryStream(corpo));
                pedido = doc.SelectSingleNode("//*[local-name()='pedido']") as XmlElement;
            }
            catch (XmlException) { }
            string cpfCnpj = Filho(pedido, "cpfCnpj")?.InnerText.Trim(), chave = Filho(pedido, "chave")?.InnerText;
            if (string.IsNullOrEmpty(cpfCnpj)) return Resposta(6);
            if (!LerClientes(dir).TryGetValue(cpfCnpj, out var chaveCerta)) return Resposta(9);
            if (chave != chaveCerta) return Resposta(11);
            if (Filho(pedido, "info") != null) return Resposta(1);
            lock (Trava)
            {
                var resposta = Filho(pedido, "respostaSolicitacao");
                if (resposta != null)
                {
                    if (!int.TryParse(Filho(resposta, "Id")?.InnerText, out int id)) return Resposta(6);
                    var arquivo = new XmlDocument();
                    var raiz = (XmlElement)arquivo.AppendChild(arquivo.CreateElement("IntegradorSolicitacao", Ns));
                    foreach (XmlNode n in resposta.ChildNodes) raiz.AppendChild(arquivo.ImportNode(n, true));
                    Directory.CreateDirectory(Path.Combine(dir, "respostas"));
                    arquivo.Save(Path.Combine(dir, "respostas", id + ".xml"));
                    return Resposta(1);
                }
                var pasta = Path.Combine(dir, "solicitacoes", cpfCnpj);
                if (!Directory.Exists(pasta)) return Resposta(3);
                foreach (var f in Directory.GetFiles(pasta, "*.xml").OrderBy(Path.GetFileName, StringComparer.Ordinal))
                {
                    var sol = new XmlDocument();
                    try { sol.Load(f); } catch (Exception) { continue; } // ainda sendo escrito: fica para depois
                    var destino = Path.Combine(dir, "entregues", cpfCnpj);
                    Directory.CreateDirectory(destino);
                    destino = Path.Combine(destino, Path.GetFileName(f));
                    if (File.Exists(destino)) File.Delete(destino);
                    File.Move(f, destino);
                    // A solicitação entregue passa a Execucao (2), como a recebe o programa.
                    var raiz = sol.DocumentElement;
                    var status = Filho(raiz, "Status") ?? (XmlElement)raiz.InsertAfter(sol.CreateElement("Status", Ns), Filho(raiz, "Manifestacao") ?? Filho(raiz, "Consulta"));
                    status.InnerText = "2";
                    return Resposta(2, "<solicitacao>" + raiz.InnerXml + "</solicitacao>");
                }
                return Resposta(3);
            }
        }

        static XmlElement Filho(XmlElement pai, string nome) =>
            pai?.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == nome);

        static Dictionary<string, string> LerClientes(string dir)
        {
            var clientes = new Dictionary<string, string>();
            var arquivo = Path.Combine(dir, "clientes.txt");
            if (!File.Exists(arquivo)) return clientes;
            foreach (var linha in File.ReadAllLines(arquivo).Select(l => l.Trim()))
            {
                int i = linha.IndexOf(';');
                if (linha.Length == 0 || linha.StartsWith("#") || i < 0) continue;
                clientes[linha.Substring(0, i).Trim()] = linha.Substring(i + 1).Trim();
            }
            return clientes;
        }

        static string Resposta(int resultado, string solicitacao = "") =>
            "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
            $"<ReceberPedidoResponse xmlns=\"{Ns}\"><ReceberPedidoResult><resultado>{resultado}</resultado>" +
            $"<descricao>{Programa.Escapar(Descricoes[resultado])}</descricao>{solicitacao}</ReceberPedidoResult>" +
            "</ReceberPedidoResponse></soap:Body></soap:Envelope>";
    }
}
