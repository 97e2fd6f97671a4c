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
}
