namespace IntegradorCertificado.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0")]
    internal sealed class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool primeiraExecucao {
            get {
                return ((bool)(this["primeiraExecucao"]));
            }
            set {
                this["primeiraExecucao"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool iniciarAoRestaurar {
            get {
                return ((bool)(this["iniciarAoRestaurar"]));
            }
            set {
                this["iniciarAoRestaurar"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool pararAoMinimizar {
            get {
                return ((bool)(this["pararAoMinimizar"]));
            }
            set {
                this["pararAoMinimizar"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool gravarLogEventos {
            get {
                return ((bool)(this["gravarLogEventos"]));
            }
            set {
                this["gravarLogEventos"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1000")]
        public short limiteHistoricoLog {
            get {
                return ((short)(this["limiteHistoricoLog"]));
            }
            set {
                this["limiteHistoricoLog"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("dfes")]
        public string diretorioArquivos {
            get {
                return ((string)(this["diretorioArquivos"]));
            }
            set {
                this["diretorioArquivos"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool iniciarServicoAutomaticamente {
            get {
                return ((bool)(this["iniciarServicoAutomaticamente"]));
            }
            set {
                this["iniciarServicoAutomaticamente"] = value;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("https://dfe-storage.example/RecepcaoPedido.asmx")]
        public string IntegradorCertificado_WsIntegracaoCertificado_RecepcaoPedido {
            get {
                return ((string)(this["IntegradorCertificado_WsIntegracaoCertificado_RecepcaoPedido"]));
            }
        }
    }
}
