namespace WsIntegracaoCertificado {
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlType(Namespace="http://dfe-storage.example/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class IntegradorSolicitacaoConsulta {
        
        private DistribuicaoDFeTipoDFe tipoDFeField;
        
        private long ultimoNsuField;
        
        private long[] nsusField;
        
        private string[] chavesField;
        
        public DistribuicaoDFeTipoDFe tipoDFe {
            get {
                return this.tipoDFeField;
            }
            set {
                this.tipoDFeField = value;
            }
        }
        
        public long ultimoNsu {
            get {
                return this.ultimoNsuField;
            }
            set {
                this.ultimoNsuField = value;
            }
        }
        
        public long[] nsus {
            get {
                return this.nsusField;
            }
            set {
                this.nsusField = value;
            }
        }
        
        public string[] chaves {
            get {
                return this.chavesField;
            }
            set {
                this.chavesField = value;
            }
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlType(Namespace="http://dfe-storage.example/")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class IntegradorSolicitacaoManifestacao {
        
        private int idLoteField;
        
        private ManifestacaoDestinatarioNFe codigoEventoField;
        
        private string[] chavesField;
        
        private string justificativaField;
        
        public int idLote {
            get {
                return this.idLoteField;
            }
            set {
                this.idLoteField = value;
            }
        }
        
        public ManifestacaoDestinatarioNFe codigoEvento {
            get {
                return this.codigoEventoField;
            }
            set {
                this.codigoEventoField = value;
            }
        }
        
        public string[] chaves {
            get {
                return this.chavesField;
            }
            set {
                this.chavesField = value;
            }
        }
        
        public string justificativa {
            get {
                return this.justificativaField;
            }
            set {
                this.justificativaField = value;
            }
        }
    }

    /// <summary>
    /// SOAP client of the maker's integration web service; its address is the setting
    /// IntegradorCertificado_WsIntegracaoCertificado_RecepcaoPedido.
    /// </summary>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="RecepcaoPedidoSoap", Namespace="http://dfe-storage.example/")]
    public class RecepcaoPedido : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        public RecepcaoPedido() {
            this.Url = global::IntegradorCertificado.Properties.Settings.Default.IntegradorCertificado_WsIntegracaoCertificado_RecepcaoPedido;
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dfe-storage.example/ReceberPedido", RequestNamespace="http://dfe-storage.example/", ResponseNamespace="http://dfe-storage.example/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public IntegradorPedidoRetorno ReceberPedido(IntegradorPedido pedido) {
            object[] results = this.Invoke("ReceberPedido", new object[] {
                        pedido});
            return ((IntegradorPedidoRetorno)(results[0]));
        }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlType(Namespace="http://dfe-storage.example/")]
    public class IntegradorPedido {
        public string chave { get; set; }
        public string cpfCnpj { get; set; }
        public IntegradorPedidoInfo info { get; set; }
        public IntegradorSolicitacao respostaSolicitacao { get; set; }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlType(Namespace="http://dfe-storage.example/")]
    public class IntegradorPedidoInfo {
        public string versao { get; set; }
        public System.DateTime dataHoraEfetivacaoCertificado { get; set; }
        public System.DateTime dataHoraVencimentoCertificado { get; set; }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlType(Namespace="http://dfe-storage.example/")]
    public class IntegradorPedidoRetorno {
        public IntegradorPedidoResultado resultado { get; set; }
        public string descricao { get; set; }
        public IntegradorSolicitacao solicitacao { get; set; }
    }

    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlType(Namespace="http://dfe-storage.example/")]
    public class IntegradorSolicitacao {
        public int Id { get; set; }
        public IntegradorSolicitacaoTipo Tipo { get; set; }
        public Galnerel.NFe.Core.CodigoUfIbge CodigoUf { get; set; }
        public IntegradorSolicitacaoConsulta Consulta { get; set; }
        public IntegradorSolicitacaoManifestacao Manifestacao { get; set; }
        public IntegradorSolicitacaoStatus Status { get; set; }
        public string Resposta { get; set; }
    }
}
