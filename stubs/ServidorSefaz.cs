// Stand-in dos serviços nacionais da SEFAZ (SOAP 1.2), escolhidos pelo conteúdo do corpo em qualquer caminho:
//   NFeDistribuicaoDFe / CTeDistribuicaoDFe (distDFeInt: distNSU, consNSU, consChNFe) sobre os documentos de
//     <dir>/<cpfCnpj>/nfe/<NSU>.xml e <dir>/<cpfCnpj>/cte/<NSU>.xml;
//   NFeRecepcaoEvento4 (envEvento de manifestação do destinatário): confere assinatura, chave, tipo e duplicidade.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace Standins
{
    public static class ServidorSefaz
    {
        const string NsSoap = "http://www.w3.org/2003/05/soap-envelope", NsNFe = "http://www.portalfiscal.inf.br/nfe";
        const string VerAplic = "STANDIN_1.0";
        static readonly Dictionary<string, string> TiposEvento = new Dictionary<string, string>
        {
            ["210200"] = "Confirmacao da Operacao",
            ["210210"] = "Ciencia da Operacao",
            ["210220"] = "Desconhecimento da Operacao",
            ["210240"] = "Operacao nao Realizada",
        };

        class Estado { public HashSet<string> Registrados = new HashSet<string>(); public long Protocolo; }

        /// <summary>
        /// Listens on plain HTTP with no client certificate. The real SEFAZ national services run
        /// over HTTPS and require the caller's ICP-Brasil client certificate.
        /// </summary>
        public static HttpListener Iniciar(int porta, string diretorio)
        {
            var estado = new Estado { Protocolo = long.Parse("891" + DateTime.Now.ToString("yyMMddHHmm") + "00") };
            return Programa.Escutar(porta, "application/soap+xml; charset=utf-8", corpo => Envelope(Responder(corpo, diretorio, estado)),
                m => Envelope($"<soap:Fault><soap:Code><soap:Value>soap:Sender</soap:Value></soap:Code><soap:Reason><soap:Text xml:lang=\"pt-BR\">{Programa.Escapar(m)}</soap:Text></soap:Reason></soap:Fault>"));
        }

        static string Envelope(string corpo) =>
            $"<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"{NsSoap}\"><soap:Body>{corpo}</soap:Body></soap:Envelope>";

        static string Agora() => DateTimeOffset.Now.ToString("yyyy-MM-dd'T'HH:mm:sszzz");

        static string Responder(byte[] corpo, string dir, Estado estado)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.Load(new MemoryStream(corpo));
            if (doc.SelectSingleNode("//*[local-name()='distDFeInt']") is XmlElement dist) return Distribuicao(dist, dir);
            if (doc.SelectSingleNode("//*[local-name()='envEvento']") is XmlElement env) return Eventos(env, estado);
            throw new InvalidOperationException("Mensagem não reconhecida: esperado distDFeInt ou envEvento.");
        }

        static IEnumerable<XmlElement> Filhos(XmlElement pai) => pai.ChildNodes.OfType<XmlElement>();
        static string Texto(XmlElement pai, string nome) => pai == null ? null : Filhos(pai).FirstOrDefault(e => e.LocalName == nome)?.InnerText.Trim();

        // ---- Distribuição de DF-e ----
        static string Distribuicao(XmlElement dist, string dir)
        {
            bool cte = dist.NamespaceURI == "http://www.portalfiscal.inf.br/cte";
            string op = cte ? "cte" : "nfe", versao = cte ? "1.00" : "1.01";
            string wsdl = cte ? "http://www.portalfiscal.inf.br/cte/wsdl/CTeDistribuicaoDFe" : "http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe";
            string cpfCnpj = Texto(dist, "CNPJ") ?? Texto(dist, "CPF");
            if (cpfCnpj == null || !Regex.IsMatch(cpfCnpj, @"^\d{11}$|^\d{14}$")) throw new InvalidOperationException("CNPJ/CPF ausente ou inválido.");
            var pasta = Path.Combine(dir, cpfCnpj, op);
            var docs = (Directory.Exists(pasta) ? Directory.GetFiles(pasta, "*.xml") : new string[0])
                .Select(f => new { Arquivo = f, Nsu = long.TryParse(Path.GetFileNameWithoutExtension(f), out long n) ? n : -1 })
                .Where(d => d.Nsu > 0).OrderBy(d => d.Nsu).ToList();
            long maximo = docs.Count > 0 ? docs[docs.Count - 1].Nsu : 0;

            var consulta = Filhos(dist).FirstOrDefault(e => e.LocalName == "distNSU" || e.LocalName.StartsWith("cons"))
                ?? throw new InvalidOperationException("distDFeInt sem distNSU/consNSU/consChNFe.");
            var chaveEl = Filhos(consulta).FirstOrDefault();
            var achados = consulta.LocalName == "distNSU" ? docs.Where(d => d.Nsu > long.Parse(Texto(consulta, "ultNSU"))).Take(50)
                : consulta.LocalName == "consNSU" ? docs.Where(d => d.Nsu == long.Parse(Texto(consulta, "NSU")))
                : chaveEl == null ? throw new InvalidOperationException("Consulta por chave sem chave.")
                : docs.Where(d => Chave(d.Arquivo, chaveEl.LocalName) == chaveEl.InnerText.Trim());
            var lote = achados.ToList();

            var sb = new StringBuilder();
            sb.Append($"<{op}DistDFeInteresseResponse xmlns=\"{wsdl}\"><{op}DistDFeInteresseResult><retDistDFeInt versao=\"{versao}\" xmlns=\"{dist.NamespaceURI}\">");
            sb.Append($"<tpAmb>{Programa.Escapar(Texto(dist, "tpAmb") ?? "1")}</tpAmb><verAplic>{VerAplic}</verAplic>");
            sb.Append(lote.Count > 0 ? "<cStat>138</cStat><xMotivo>Documento localizado</xMotivo>" : "<cStat>137</cStat><xMotivo>Nenhum documento localizado</xMotivo>");
            sb.Append($"<dhResp>{Agora()}</dhResp><ultNSU>{(lote.Count > 0 ? lote[lote.Count - 1].Nsu : maximo):D15}</ultNSU><maxNSU>{maximo:D15}</maxNSU>");
            if (lote.Count > 0)
            {
                sb.Append("<loteDistDFeInt>");
                foreach (var d in lote)
                {
                    var texto = File.ReadAllText(d.Arquivo);
                    var xml = new XmlDocument();
                    xml.LoadXml(texto);
                    var raiz = xml.DocumentElement;
                    sb.Append($"<docZip NSU=\"{d.Nsu:D15}\" schema=\"{raiz.LocalName}_v{raiz.GetAttribute("versao")}.xsd\">{Compactar(texto)}</docZip>");
                }
                sb.Append("</loteDistDFeInt>");
            }
            return sb.Append($"</retDistDFeInt></{op}DistDFeInteresseResult></{op}DistDFeInteresseResponse>").ToString();
        }

        /// <summary>Texto do primeiro elemento com esse nome local (chNFe, chCTe), em qualquer profundidade.</summary>
        static string Chave(string arquivo, string nome)
        {
            var xml = new XmlDocument();
            xml.Load(arquivo);
            return xml.GetElementsByTagName(nome, "*").Cast<XmlNode>().FirstOrDefault()?.InnerText.Trim();
        }

        static string Compactar(string texto)
        {
            var saida = new MemoryStream();
            using (var gz = new GZipStream(saida, CompressionMode.Compress))
            {
                var bytes = new UTF8Encoding(false).GetBytes(texto);
                gz.Write(bytes, 0, bytes.Length);
            }
            return Convert.ToBase64String(saida.ToArray());
        }

        // ---- Recepção de eventos (manifestação do destinatário) ----
        static string Eventos(XmlElement env, Estado estado)
        {
            var eventos = Filhos(env).Where(e => e.LocalName == "evento").ToList();
            if (eventos.Count == 0) throw new InvalidOperationException("envEvento sem evento.");
            var sb = new StringBuilder();
            string tpAmbLote = Programa.Escapar(Texto(Filhos(eventos[0]).FirstOrDefault(e => e.LocalName == "infEvento"), "tpAmb") ?? "1");
            sb.Append($"<nfeResultMsg xmlns=\"http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4\"><retEnvEvento versao=\"1.00\" xmlns=\"{NsNFe}\">");
            sb.Append($"<idLote>{Programa.Escapar(Texto(env, "idLote"))}</idLote><tpAmb>{tpAmbLote}</tpAmb><verAplic>{VerAplic}</verAplic>");
            sb.Append("<cOrgao>91</cOrgao><cStat>128</cStat><xMotivo>Lote de Evento Processado</xMotivo>");
            foreach (var ev in eventos)
            {
                var inf = Filhos(ev).FirstOrDefault(e => e.LocalName == "infEvento");
                var det = inf == null ? null : Filhos(inf).FirstOrDefault(e => e.LocalName == "detEvento");
                string ch = Texto(inf, "chNFe"), tp = Texto(inf, "tpEvento"), seq = Texto(inf, "nSeqEvento");
                string desc = Texto(det, "descEvento"), just = Texto(det, "xJust"), protocolo = null;
                TiposEvento.TryGetValue(tp ?? "", out string nome);
                int cStat; string motivo;
                // Only the signature, the key's check digit, the event type, the description and
                // the justification length are checked. The real event service also rejects events
                // for an NF-e it does not hold, or from an author not entitled to manifest on it.
                if (inf == null || !AssinaturaValida(ev, inf.GetAttribute("Id"))) { cStat = 297; motivo = "Rejeição: Assinatura difere do calculado"; }
                else if (!ChaveValida(ch)) { cStat = 236; motivo = "Rejeição: Chave de Acesso com dígito verificador inválido"; }
                else if (nome == null) { cStat = 491; motivo = "Rejeição: O tpEvento informado inválido"; }
                else if (desc != nome || (tp == "210240" && (just == null || just.Length < 15 || just.Length > 255)))
                { cStat = 493; motivo = "Rejeição: Evento não atende o Schema XML específico"; }
                else lock (estado)
                    {
                        // Registered events live only in this in-memory set, so a restart of the
                        // listener forgets them. The real service keeps registered events, so a
                        // repeat there stays a duplicate.
                        if (!estado.Registrados.Add(ch + "|" + tp + "|" + seq)) { cStat = 573; motivo = "Rejeição: Duplicidade de evento"; }
                        else { cStat = 135; motivo = "Evento registrado e vinculado a NF-e"; protocolo = (++estado.Protocolo).ToString("D15"); }
                    }
                sb.Append($"<retEvento versao=\"1.00\"><infEvento><tpAmb>{Programa.Escapar(Texto(inf, "tpAmb"))}</tpAmb><verAplic>{VerAplic}</verAplic>");
                sb.Append($"<cOrgao>91</cOrgao><cStat>{cStat}</cStat><xMotivo>{motivo}</xMotivo><chNFe>{Programa.Escapar(ch)}</chNFe>");
                sb.Append($"<tpEvento>{Programa.Escapar(tp)}</tpEvento><xEvento>{nome}</xEvento><nSeqEvento>{Programa.Escapar(seq)}</nSeqEvento>");
                sb.Append($"<dhRegEvento>{Agora()}</dhRegEvento>{(protocolo == null ? "" : "<nProt>" + protocolo + "</nProt>")}</infEvento></retEvento>");
            }
            return sb.Append("</retEnvEvento></nfeResultMsg>").ToString();
        }

        /// <summary>Assinatura envelopada do evento: uma referência a "#Id" do infEvento, conferida com o certificado do KeyInfo.</summary>
        static bool AssinaturaValida(XmlElement evento, string id)
        {
            try
            {
                var doc = new XmlDocument { PreserveWhitespace = true };
                doc.LoadXml(evento.OuterXml);
                var assinatura = Filhos(doc.DocumentElement).FirstOrDefault(e => e.LocalName == "Signature" && e.NamespaceURI == SignedXml.XmlDsigNamespaceUrl);
                if (assinatura == null || string.IsNullOrEmpty(id)) return false;
                var sx = new SignedXml(doc);
                sx.LoadXml(assinatura);
                if (sx.SignedInfo.References.Count != 1 || ((Reference)sx.SignedInfo.References[0]).Uri != "#" + id) return false;
                var cert = sx.KeyInfo.OfType<KeyInfoX509Data>().SelectMany(x => x.Certificates.Cast<X509Certificate2>()).FirstOrDefault();
                // Passing true checks only the signature against the certificate's key, not the
                // certificate's validity period or chain. The real service also rejects expired or
                // untrusted certificates.
                return cert != null && sx.CheckSignature(cert, true);
            }
            catch (Exception) { return false; }
        }

        /// <summary>44 dígitos e dígito verificador módulo 11 sobre os 43 primeiros.</summary>
        static bool ChaveValida(string chave) =>
            chave != null && Regex.IsMatch(chave, @"^\d{44}$") && new Galnerel.NFe.Servicos.Modulo11().DigitoVerificador(chave.Substring(0, 43)) == chave[43] - '0';
    }
}
