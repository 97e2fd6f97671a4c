using System.CodeDom.Compiler;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

#pragma warning disable 1591

namespace WsIntegracaoCertificado
{
    [GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    public delegate void ReceberPedidoCompletedEventHandler(object sender, ReceberPedidoCompletedEventArgs e);
}
