namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Properties {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("belnetor.Sage100.Wawi.ErwKundLiefPflege.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string Artikel_X0_X1_X2_fuer_X3_X4_X5_nicht_zulaessig {
            get {
                return ResourceManager.GetString("Artikel_X0_X1_X2_fuer_X3_X4_X5_nicht_zulaessig", resourceCulture);
            }
        }
        
        public static string Artikelnummer_X0_nicht_in_Artikelgruppe_X1 {
            get {
                return ResourceManager.GetString("Artikelnummer_X0_nicht_in_Artikelgruppe_X1", resourceCulture);
            }
        }
        
        public static string Datensatz_fuer_X0_bereits_vorhanden {
            get {
                return ResourceManager.GetString("Datensatz_fuer_X0_bereits_vorhanden", resourceCulture);
            }
        }
        
        public static string Datensatz_X0_kann_von_X1_Werten_uebersteuert_werden {
            get {
                return ResourceManager.GetString("Datensatz_X0_kann_von_X1_Werten_uebersteuert_werden", resourceCulture);
            }
        }
        
        public static string Datensatz_X0_kann_X1_Werte_uebersteuern {
            get {
                return ResourceManager.GetString("Datensatz_X0_kann_X1_Werte_uebersteuern", resourceCulture);
            }
        }
        
        public static string DatumVon_groesser_DatumBis {
            get {
                return ResourceManager.GetString("DatumVon_groesser_DatumBis", resourceCulture);
            }
        }
        
        public static string Email_Adresse_Leer {
            get {
                return ResourceManager.GetString("Email_Adresse_Leer", resourceCulture);
            }
        }
        
        public static string Email_Artikel_nicht_lieferbar {
            get {
                return ResourceManager.GetString("Email_Artikel_nicht_lieferbar", resourceCulture);
            }
        }
        
        public static string Email_Artikel_X0_X1_X2_nicht_lieferbar__ID_X3 {
            get {
                return ResourceManager.GetString("Email_Artikel_X0_X1_X2_nicht_lieferbar__ID_X3", resourceCulture);
            }
        }
        
        public static string Keine_Berechtigung_fuer_X0 {
            get {
                return ResourceManager.GetString("Keine_Berechtigung_fuer_X0", resourceCulture);
            }
        }
        
        public static string Konto_X0_nicht_in_Kontogruppe_X1 {
            get {
                return ResourceManager.GetString("Konto_X0_nicht_in_Kontogruppe_X1", resourceCulture);
            }
        }
        
        public static string Kontoart_X0_ungueltig_Zulaessige_Werte_D_oder_K {
            get {
                return ResourceManager.GetString("Kontoart_X0_ungueltig_Zulaessige_Werte_D_oder_K", resourceCulture);
            }
        }
        
        public static string Land_X0_nicht_in_Landgruppe_X1 {
            get {
                return ResourceManager.GetString("Land_X0_nicht_in_Landgruppe_X1", resourceCulture);
            }
        }
        
        public static string Menge_X0_kann_fuer_Artikel_X1_nicht_geliefert_werden__Pos_wird_angepasst {
            get {
                return ResourceManager.GetString("Menge_X0_kann_fuer_Artikel_X1_nicht_geliefert_werden__Pos_wird_angepasst", resourceCulture);
            }
        }
        
        public static string Modus_X0_fuer_KontoArtikel_nicht_definiert {
            get {
                return ResourceManager.GetString("Modus_X0_fuer_KontoArtikel_nicht_definiert", resourceCulture);
            }
        }
        
        public static string Nur_Unbefristet_oder_DatumBis_zulaessig {
            get {
                return ResourceManager.GetString("Nur_Unbefristet_oder_DatumBis_zulaessig", resourceCulture);
            }
        }
        
        public static string Textbausteine_einfuegen_ehlgeschlagen_X0 {
            get {
                return ResourceManager.GetString("Textbausteine_einfuegen_ehlgeschlagen_X0", resourceCulture);
            }
        }
    }
}
