namespace Telbetec.FiStore.FiServ.Properties {
    
    
    /// <summary>
    ///  Třída s prostředky: 
    /// </summary>
    // Tato třída byla vygenerována automaticky třídou StronglyTypedResourceBuilder
    // prostřednictvím nástroje, jako je ResGen nebo Visual Studio.
    // Chcete-li přidat nebo odebrat člena, upravte soubor .ResX a potom znovu spusťte ResGen
    // s přepínačem /str nebo znovu vytvořte projekt VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        /// <summary>
        ///  Vrací třídu ResourceManager v mezipaměti používanou touto třídou. 
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Telbetec.FiStore.FiServ.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///  Přepíše vlastnost CurrentUICulture aktuálního vlákna pro všechna 
        ///  vyhledání prostředků se silným typem s využitím této třídy prostředků.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///  Vyhledá prostředek typu System.Drawing.Icon dlaždice (Ikona).
        /// </summary>
        internal static System.Drawing.Icon FiServ1 {
            get {
                object obj = ResourceManager.GetObject("FiServ1", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
        
        /// <summary>
        ///  Vyhledá prostředek typu System.Drawing.Icon dlaždice (Ikona).
        /// </summary>
        internal static System.Drawing.Icon FiServIcon {
            get {
                object obj = ResourceManager.GetObject("FiServIcon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }
    }
}
