// Stand-in for the Renlarex host: a position of a production order (material, operation, work place, ...)
// read from ELBELORPpsFaBelegePositionen (Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition).
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class BelegPosition
    {
        public BelegPosition() { }

        internal BelegPosition(IGenericReader r)
        {
            BelegHandle = r.GetInt32("BelID");
            BelegPositionsHandle = r.GetInt32("BelPosID");
            Position = r.GetInt16("Position");
            RessourceTyp = r.GetString("RessourceTyp");
            RessourceNummer = r.GetString("RessourceNummer");
            AuspraegungsHandle = r.GetInt32("AuspraegungID");
            PlatzHandle = r.GetInt32("PlatzID");
            Menge = r.GetDecimal("Menge");
            MengeNks = r.GetInt16("MengeNKS");
            Umrechnungsfaktor = r.GetDecimal("Umrechnungsfaktor");
            IstEinmalmenge = r.GetInt16("IstEinmalmenge");
            Sollmenge = r.GetDecimal("Sollmenge");
            Fertigungsmenge = r.GetDecimal("Fertigungmenge");
            IstMenge = r.GetDecimal("Istmenge");
            Preis = r.GetDecimal("Preis");
            Materialteileart = r.GetString("Materialteileart");
            SollRuestzeitText = r.GetString("Ruestzeittext");
            StueckzeitText = r.GetString("Stueckzeittext");
            FremdfertigerKonto = r.GetString("Fremdfertiger");
            Leistungsgrad = r.GetDecimal("Leistungsgrad");
            Schwundart = r.GetString("Schwundart");
            Schwund = r.GetDecimal("Schwund");
            Dimensionstext = r.GetString("Dimensionstext");
            RessourceNummerAG = r.GetString("RessourceNummerAg");
            BelegHandleNachfolgerIntern = r.GetInt32("BelIDNachfolger");
            Bedarfstermin = r.GetDateTime("Bedarfstermin");
            BelegHandleNachfolger = BelegHandleNachfolgerIntern;
            Stueckzeit = r.GetDecimal("Stueckzeit");
            SollStarttermin = r.GetDateTime("Sollstarttermin");
            SollEndtermin = r.GetDateTime("Sollendtermin");
            for (int i = 0; i < r.FieldCount; i++)
                if (r.GetName(i).StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                    UserProperties.Add(new UserDefinedField(r.GetName(i), r.GetName(i), 0, false, null, true, null) { Value = r.IsDBNull(i) ? null : r.GetValue(i) });
        }

        /// <summary>The date the material of the position is needed (101).</summary>
        public DateTime Bedarfstermin { get; set; }

        /// <summary>The work place of an operation position (AG).</summary>
        public string RessourceNummerAG { get; set; } = string.Empty;

        /// <summary>User fields set on the position, written to its row by Beleg.Save.</summary>
        public Dictionary<string, object> UserDefinedPropertiesChanged { get; } = new Dictionary<string, object>();

        public void set_UserDefinedProperty(string name, object value) => UserDefinedPropertiesChanged[name] = value;
        /// <summary>UserDefinedProperty(name) (015, 021): the value of a user field set on the position (else as loaded), which VB also sets.</summary>
        public UserDefinedPropertyAccessor UserDefinedProperty => new UserDefinedPropertyAccessor(this);
        /// <summary>The factor of the stock unit (015's name of Umrechnungsfaktor).</summary>
        public decimal UmrechnungsfaktorLME { get => Umrechnungsfaktor; set => Umrechnungsfaktor = value; }

        public int BelegHandle { get; set; }
        public int BelegPositionsHandle { get; set; }
        /// <summary>The handle of a position not saved yet.</summary>
        public int BelegPositionsHandleIntern { get; set; }
        /// <summary>The production order that makes this position's material (a sub-assembly), 0 for none.</summary>
        public int BelegHandleNachfolgerIntern { get; set; }
        public short Position { get; set; }
        /// <summary>MA material, AP work place, MI worker, AG operation, FF external production, ...</summary>
        public string RessourceTyp { get; set; } = string.Empty;
        public string RessourceNummer { get; set; } = string.Empty;
        public PositionstypBelegposition PositionType => RessourceTyp == "MA" ? PositionstypBelegposition.ArtikelMaterial
            : RessourceTyp == "FF" ? PositionstypBelegposition.Fremdfertigung
            : RessourceTyp == "UA" ? PositionstypBelegposition.Unterauftrag : PositionstypBelegposition.Ressource;
        /// <summary>The article of a material position (its resource number).</summary>
        public string Artikelnummer => RessourceNummer;
        public string Matchcode { get; set; } = string.Empty;
        public string Lagermengeneinheit { get; set; } = string.Empty;
        /// <summary>The entry screen's state of the position (IsSelected, IsDeleted).</summary>
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get; } = new Renlarex.OfficeLine.Shared.ParameterBag();
        public int AuspraegungsHandle { get; set; }
        /// <summary>The same under the name 173 reads.</summary>
        public int AuspraegungId { get => AuspraegungsHandle; set => AuspraegungsHandle = value; }
        public int PlatzHandle { get; set; }
        public decimal Menge { get; set; }
        public short MengeNks { get; set; }
        public decimal Umrechnungsfaktor { get; set; }
        /// <summary>The ERP's flag (-1/0).</summary>
        public short IstEinmalmenge { get; set; }
        public decimal Sollmenge { get; set; }
        public decimal Fertigungsmenge { get; set; }
        public decimal IstMenge { get; set; }
        public decimal Preis { get; set; }
        public string Materialteileart { get; set; } = string.Empty;
        public string SollRuestzeitText { get; set; } = string.Empty;
        public string StueckzeitText { get; set; } = string.Empty;
        public string FremdfertigerKonto { get; set; } = string.Empty;
        public decimal Leistungsgrad { get; set; }
        public bool IstAktiv { get; set; } = true;
        public List<ArbeitsgangPosition> ArbeitsgangPositionen { get; } = new List<ArbeitsgangPosition>();
        public Renlarex.OfficeLine.Shared.ParameterBag GARRITIXProperties { get; set; } = new Renlarex.OfficeLine.Shared.ParameterBag();
        /// <summary>Loss kind ("%" for a rate) and loss of the position.</summary>
        public string Schwundart { get; set; } = string.Empty;
        public decimal Schwund { get; set; }
        public string Dimensionstext { get; set; } = string.Empty;
        /// <summary>The planned unit price of the position (its Preis) in the company currency.</summary>
        public decimal SollEinzelpreis => Preis;
        public string Wkz { get; set; } = "EUR";

        internal void LoadArbeitsgaenge(Mandant mandant)
        {
            using (var r = mandant.MainDevice.GenericConnection.ExecuteReader("SELECT * FROM ELBELORPpsFaBelegeAGPositionen WHERE Mandant = " + mandant.Id
                                                                              + " AND BelPosID = " + BelegPositionsHandle + " ORDER BY Position, BelAGPosID"))
                while (r.Read()) ArbeitsgangPositionen.Add(new ArbeitsgangPosition(r));
        }
            // names of the availability check (101): the material's variant, the position number as shown
        public string Variante { get; set; } = string.Empty;
        public string PositionExtern => Position.ToString();
        public string PositionExternAnzeige { get => _positionExternAnzeige ?? Position.ToString(); set => _positionExternAnzeige = value; }
        private string _positionExternAnzeige;
        /// <summary>The saved production order that makes this position's material (BelIDNachfolger), 0 for none.</summary>
        public int BelegHandleNachfolger { get; set; }
        /// <summary>The work place position an operation position belongs to, 0 for none.</summary>
        public int BelegPositionsHandleArbeitsplatz { get; set; }
        /// <summary>The position's user fields (USER_ columns of ELBELORPpsFaBelegePositionen), read with the order.</summary>
        public UserDefinedFieldCollection UserProperties { get; } = new UserDefinedFieldCollection();
        /// <summary>The time per piece of an operation.</summary>
        public decimal Stueckzeit { get; set; }
        public DateTime SollStarttermin { get; set; }
        public DateTime SollEndtermin { get; set; }

        /// <summary>Makes the position a new, empty position of the company.</summary>
        public void Initialize(Mandant mandant)
        {
            BelegHandle = 0;
            BelegPositionsHandle = 0;
            UserProperties.Clear();
            UserDefinedPropertiesChanged.Clear();
        }

        /// <summary>Copies the values of <paramref name="source"/> (not its handles) onto this position.</summary>
        public void CopyValues(BelegPosition source)
        {
            foreach (var pi in typeof(BelegPosition).GetProperties())
                if (pi.CanRead && pi.CanWrite && pi.GetIndexParameters().Length == 0
                    && pi.Name != nameof(BelegHandle) && pi.Name != nameof(BelegPositionsHandle) && pi.Name != nameof(BelegPositionsHandleIntern))
                    pi.SetValue(this, pi.GetValue(source));
            foreach (var f in source.UserProperties)
                UserProperties.Add(new UserDefinedField(f.Name, f.Name, 0, false, null, true, null) { Value = f.Value });
            foreach (var kv in source.UserDefinedPropertiesChanged) UserDefinedPropertiesChanged[kv.Key] = kv.Value;
        }
}
}
