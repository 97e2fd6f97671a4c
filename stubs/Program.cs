// Entrada dos stand-ins (servidores que substituem, só em 127.0.0.1, o serviço de integração do fabricante
// e os serviços nacionais da SEFAZ) e o laço HTTP que ambos usam.
// Uso: mono Standins.exe integracao|sefaz <porta> <diretorioDados>
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace Standins
{
    public static class Programa
    {
        public static int Main(string[] args)
        {
            if (args.Length != 3 || (args[0] != "integracao" && args[0] != "sefaz"))
            {
                Console.Error.WriteLine("Uso: mono Standins.exe integracao|sefaz <porta> <diretorioDados>");
                return 2;
            }
            int porta = int.Parse(args[1]);
            if (args[0] == "integracao") ServidorIntegracao.Iniciar(porta, args[2]);
            else ServidorSefaz.Iniciar(porta, args[2]);
            Console.WriteLine($"{args[0]} em http://127.0.0.1:{porta}/ dados {Path.GetFullPath(args[2])}");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>Escuta em 127.0.0.1:porta; cada pedido é atendido numa thread do pool.
        /// responder recebe o corpo; se lançar, falha (se houver) faz o corpo da resposta 500.</summary>
        public static HttpListener Escutar(int porta, string tipo, Func<byte[], string> responder, Func<string, string> falha)
        {
            var ouvinte = new HttpListener();
            ouvinte.Prefixes.Add($"http://127.0.0.1:{porta}/");
            ouvinte.Start();
            new Thread(() =>
            {
                while (ouvinte.IsListening)
                {
                    HttpListenerContext c;
                    try { c = ouvinte.GetContext(); } catch { break; }
                    ThreadPool.QueueUserWorkItem(_ => Atender(c, tipo, responder, falha));
                }
            }) { IsBackground = true }.Start();
            return ouvinte;
        }

        static void Atender(HttpListenerContext c, string tipo, Func<byte[], string> responder, Func<string, string> falha)
        {
            try
            {
                var pedido = new MemoryStream();
                c.Request.InputStream.CopyTo(pedido);
                string corpo;
                try { corpo = responder(pedido.ToArray()); }
                catch (Exception e)
                {
                    c.Response.StatusCode = 500;
                    corpo = falha != null ? falha(e.Message) : e.Message;
                }
                var bytes = new UTF8Encoding(false).GetBytes(corpo);
                c.Response.ContentType = tipo;
                c.Response.ContentLength64 = bytes.Length;
                c.Response.OutputStream.Write(bytes, 0, bytes.Length);
                c.Response.Close();
            }
            catch (Exception e) { Console.Error.WriteLine(e.Message); try { c.Response.Abort(); } catch { } }
        }

        internal static string Escapar(string texto) => System.Security.SecurityElement.Escape(texto ?? "");
    }
}
