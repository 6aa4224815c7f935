// Stand-in for the Renlarex host: a position of a sales/purchase document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition).
// Quantities: MengeBasis = Menge × conversion factor of the position's quantity kind (Mengenart).
using System;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegVorgangspositionsReferenzCollection : List<BelegVorgangspositionsReferenz> { }

    public class BelegPositionVerursacherCollection : List<BelegPositionVerursacher> { }

    /// <summary>Data service flags of a position (BelegPosition.DataServiceTransfer).</summary>
    public class BelegPositionDataServiceTransfer
    {
        public bool VKZubehoerLoeschen { get; set; }
        // offer a replacement article on entry (101)
        public bool CheckErsatzArtikel { get; set; }
        public bool TextposLoeschen { get; set; }
        // frame-contract results (RahmenvertragsHelper of 013)
        public bool RahmenvertragMoeglich { get; set; }
        public string RahmenvertragFehler { get; set; } = string.Empty;
        public bool ZeigeRAVAuswahl { get; set; }
        // quantities in trade and packaging unit shown by the client (056)
        public decimal MengeHandel { get; set; }
        public decimal MengeVerpackung { get; set; }
    }

    public class BelegPosition
    {
        public BelegPosition(Beleg parent)
        {
            Parent = parent;
            if (parent != null) Erfassungsart = parent.Erfassungsart;
        }

        public Beleg Parent { get; internal set; }
        public int Handle { get; set; }
        public int HandleNew => Handle;
        /// <summary>The document's handle (also before its first save).</summary>
        public int BelegHandleNew => Parent?.Handle ?? 0;
        /// <summary>The position's key in the collection, the same before and after the save gives it a handle.</summary>
        public string CollectionKeyWithoutNewHandle => CollectionKey;
        public int HandleReferenz { get; set; }
        public string Positionsnummer { get; set; }
        public Positionstyp Positionstyp { get; set; } = Positionstyp.Artikel;
        public string Artikelnummer { get; set; }
        public int AuspraegungsHandle { get; set; }
        /// <summary>The same under the name 173 reads.</summary>
        public int AuspraegungId { get => AuspraegungsHandle; set => AuspraegungsHandle = value; }
        public string Bezeichnung1 { get; set; }
        public string Langtext { get; set; }
        public string LangtextHtml { get; set; }
        public string LangtextRtf { get; set; }
        public string DimensionstextHtml { get; set; }
        public string DimensionstextRtf { get; set; }
        public bool LangtextIstRichtext { get; set; }
        /// <summary>The article's match code.</summary>
        public string Matchcode { get; set; }
        public ZubehoerKennung VKZubehoerKennung { get; set; }
        public string VKZubehoertext { get; set; }
        public string VKZubehoertextHtml { get; set; }
        public string VKZubehoertextRtf { get; set; }
        public short Steuercode { get; set; }
        public short SteuercodeOld { get; set; }
        public short SteuercodeKennzeichen { get; set; }
        /// <summary>The position's key in the document's position collection.</summary>
        public string CollectionKey { get; internal set; } = System.Guid.NewGuid().ToString("N");
        public string Mengeneinheit { get; set; }
        public string BasisMengeneinheit { get; set; }
        public string HandelMengeneinheit { get; set; }
        public string VKVerpackungsMengeneinheit { get; set; }
        public decimal UmrechnungsfaktorHandelME { get; set; } = 1m;
        public decimal UmrechnungsfaktorLagerME { get; set; } = 1m;
        public decimal VKUmrechnungsfaktorVerpackungsME { get; set; } = 1m;
        public short MengeBasisNks { get; set; } = 3;
        public short MengeHandelNks { get; set; } = 3;
        public short MengeLagerNks { get; set; } = 3;
        public short VKMengeVerpackungNks { get; set; } = 3;
        public ArtikelMengenart Mengenart { get; set; } = ArtikelMengenart.Handelsmengenart;
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public decimal Einzelpreis { get; set; }
        public decimal Gesamtpreis { get; set; }
        /// <summary>Net total in the company's own currency.</summary>
        public decimal GesamtpreisInternEW => Gesamtpreis;
        public DateTime Liefertermin { get; set; }
        public int Lieferwoche { get; set; }
        /// <summary>The delivery week as loaded (set without recomputing the date).</summary>
        public int LieferwocheLoad { get => Lieferwoche; set => Lieferwoche = value; }
        public bool IstErledigt { get; set; }
        public bool HatLagerfuehrung { get; set; } = true;
        public decimal GleichgewichtsstatistikGeliefert { get; set; }
        public int VorgangspositionsHandle { get; set; }
        public BelegVorgangspositionsReferenzCollection VorgangspositionsReferenzen { get; set; } = new BelegVorgangspositionsReferenzCollection();
        public bool HatMehrereVorgangspositionsReferenzen => VorgangspositionsReferenzen != null && VorgangspositionsReferenzen.Count > 1;
        public BelegPositionVerursacherCollection VerursacherCollection { get; set; }
        public int VKUrsprungsHandle { get; set; }
        public int VKProjektEKPreisPositionsHandle { get; set; }
        public int RahmenvertragPosHandleLoad { get; set; }
        public Stuecklistentyp Stuecklistentyp { get; set; }
        public BelegStuecklisteCollection Stueckliste { get; set; } = new BelegStuecklisteCollection();
        /// <summary>The parts list as the position was loaded.</summary>
        public BelegStuecklisteCollection StuecklistenLoad { get; set; } = new BelegStuecklisteCollection();
        /// <summary>Elements removed from the bill of materials since the last save.</summary>
        public BelegStuecklisteCollection StuecklisteDeleted { get; set; } = new BelegStuecklisteCollection();
        public BelegPositionDataServiceTransfer DataServiceTransfer { get; } = new BelegPositionDataServiceTransfer();
        public ZubehoerAktualisieren VKZubehoerAktualisieren { get; set; }
        public int VKZubehoerHandle { get; set; }
        public short VKZubehoerZuordnung { get; set; }
        public string VKZubehoerartikelZu { get; set; } = string.Empty;
        public int VKUrsprungsHandleLoad { get; set; }
        public int BezugZuPosition { get; set; }
        public short EinzelpreisNks { get; set; } = 2;
        public bool HatFolgeVorgangspos { get; set; }
        public decimal Rabatt { get; set; }
        public int RahmenvertragsHandle { get; set; }
        /// <summary>Position of the line in its document (1-based); 0 when it is not in one.</summary>
        public int Reihenfolge => Parent == null ? 0 : Parent.Positionen.IndexOf(this) + 1;

        /// <summary>Appends a bill-of-materials element for the article with the base quantity and returns it.</summary>
        public BelegStueckliste InitializeStuecklistenelement(string artikelnummer, int auspraegungsHandle, decimal mengeBasis)
        {
            var element = new BelegStueckliste { Parent = this, Artikelnummer = artikelnummer, AuspraegungsHandle = auspraegungsHandle, MengeBasis = mengeBasis, BelegHandle = Parent?.Handle ?? 0, PositionsHandle = Handle, Lagerplatz = new LagerPositionCollection() };
            // the quantity given is also the element's factor per piece (019/173 pass the factor and set the base quantity
            // themselves, 048 sets its factor itself)
            element.MengeFaktor = mengeBasis;
            // the component's stock position on its article's bin (ELBELORArtikel.PlatzID), when it has one
            var man = Parent?.Mandant;
            var platz = man == null ? 0 : man.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORArtikel", "Mandant = " + man.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(artikelnummer), 0);
            if (platz != 0) element.Lagerplatz.Add(new LagerPosition { PlatzHandle = platz, Menge = mengeBasis, MengeBasis = mengeBasis });
            Stueckliste.Add(element);
            return element;
        }

        public void RefreshStatusmengen() { }

        /// <summary>Sets the stock places from the bin proposals of the article (Lagerzuordnung): a purchase receives on the
        /// article's bin, a sale takes from the bins that hold it (173).</summary>
        public void SetLagerplatzzuordnung(bool mitBestand)
            => Lagerplatz = Lagerzuordnen(Parent.Mandant, Artikelnummer, AuspraegungsHandle, MengeBasis, Erfassungsart);

        internal static LagerPositionCollection Lagerzuordnen(Mandant mandant, string artikelnummer, int auspraegung, decimal mengeBasis, Erfassungsart erfassungsart)
        {
            var result = new LagerPositionCollection();
            foreach (var p in new Lagerzuordnung(mandant, DateTime.Today).ErstellePlatzvorschlaege(artikelnummer, auspraegung, mengeBasis,
                         erfassungsart == Erfassungsart.Einkauf ? Lagerwirkung.Zugang : Lagerwirkung.Abgang))
                result.Add(new LagerPosition { PlatzHandle = p.PlatzHandle, Menge = p.MengeLager, MengeBasis = p.MengeLager });
            return result;
        }

        /// <summary>Books the whole quantity on the one stock place.</summary>
        /// <summary>A bin that may be unset (none: 0).</summary>
        public void SetLagerplatz(int? platzHandle, string kurzbezeichnung) => SetLagerplatz(platzHandle ?? 0, kurzbezeichnung);

        public void SetLagerplatz(int platzHandle, string kurzbezeichnung)
            => Lagerplatz = new LagerPositionCollection { new LagerPosition { PlatzHandle = platzHandle, Kurzbezeichnung = kurzbezeichnung, Menge = Menge, MengeBasis = MengeBasis } };

        public bool get_IstPositionstypWirkung(PositionstypWirkung wirkung)
            => wirkung == PositionstypWirkung.Artikel ? Positionstyp == Positionstyp.Artikel : Positionstyp == Positionstyp.Textinformation;

        public void RefreshMenge() => RefreshMenge(true);
        /// <summary>The stock places of the line: empty on a new line.</summary>
        public LagerPositionCollection Lagerplatz { get; set; } = new LagerPositionCollection();
        public UserDefinedFieldCollection UserProperties { get; } = new UserDefinedFieldCollection();
        public UserPropertyAccessor UserProperty => new UserPropertyAccessor(UserProperties);
        // read by the EDIFACT tools (013)
        public short Artikeltyp { get; set; }
        public string Dimensionstext { get; set; } = string.Empty;
        public decimal SollEinzelpreis { get; set; }
        /// <summary>The currency of the position: the document's.</summary>
        public string Wkz => Parent?.Wkz;
        public decimal Gesamteigenmasse { get; set; }
        public decimal GesamtpreisInternBrutto { get; set; }
        public string HandelsmengeBerechnung { get; set; } = string.Empty;
        public string HandelsmengeDimensionen { get; set; } = string.Empty;
        public int Steuerperiode { get; set; }
        public decimal VKEinzelgewicht { get; set; }
        public decimal VKGesamtgewicht => VKEinzelgewicht * Menge;
        public string VKGrundpreisMengeneinheit { get; set; } = string.Empty;
        public decimal VKMengeBasisGrundpreis { get; set; }
        public decimal VKUmrechnungsfaktorGrundpreisME { get; set; }
        // called by the MDE build engines (015): the supplier's confirmed date, the quantity before a change, reserved
        public DateTime EKBestaetigterTermin { get; set; }
        public decimal MengeAlt { get; set; }
        public bool VKIstReserviert { get; set; }
        /// <summary>A copy of the parts list (015 keeps it over Calculate).</summary>
        public BelegStuecklisteCollection CloneStueckliste() => CloneDataStuecklisteToStueckliste(Stueckliste);
        /// <summary>The parts-list element's base quantity for <paramref name="mengeBasis"/> of this position: × its factor.</summary>
        public void CalculateStuecklistenelement(decimal mengeBasis, BelegStueckliste element, bool mitUnterstueckliste)
            => element.MengeBasis = mengeBasis * element.MengeFaktor;
        // frame contracts (RahmenvertragsHelper of 013)
        public decimal MengeBasisLoad { get; set; }
        public PosMerkmalTemp PosMerkmalTemp { get; set; }
        public int RahmenvertragPositionsHandle { get; set; }
        /// <summary>Assigns the frame contract: the position keeps its handle (0 is refused with a text).</summary>
        public bool RahmenvertragValidateAndZuordnung(int rahmenvertragHandle, bool mitMeldung, ref string fehlertext)
        {
            if (rahmenvertragHandle <= 0) { fehlertext = "Kein Rahmenvertrag"; return false; }
            RahmenvertragPositionsHandle = rahmenvertragHandle;
            return true;
        }
        public ParameterBag GARRITIXProperties { get; set; } = new ParameterBag();
        public ParameterBag Bag { get; } = new ParameterBag();

        public bool Initialize(Positionstyp positionstyp)
        {
            Positionstyp = positionstyp;
            return true;
        }

        /// <summary>Sets the article; name and units come from the article master (ELBELORArtikel).
        /// False (with an error on the document) when the article does not exist.</summary>
        public bool SetArtikel(string artikelnummer, int auspraegungsHandle = 0)
        {
            Artikelnummer = artikelnummer;
            AuspraegungsHandle = auspraegungsHandle;
            var man = Parent?.Mandant;
            if (man == null) return true;
            var where = "Mandant = " + man.Id + " AND Artikelnummer = '" + (artikelnummer ?? string.Empty).Replace("'", "''") + "'";
            if (man.MainDevice.Lookup.RowCount("*", "ELBELORArtikel", where) == 0)
            {
                Parent.Errors.AppendError(25020, "Artikel '" + artikelnummer + "' nicht gefunden.");
                return false;
            }
            Bezeichnung1 = man.MainDevice.Lookup.GetString("Bezeichnung1", "ELBELORArtikel", where);
            Matchcode = man.MainDevice.Lookup.GetString("Matchcode", "ELBELORArtikel", where);
            LoadArtikelEinheiten();
            if (Parent.Erfassungsart == Erfassungsart.Einkauf) LoadLieferantEinheit();
            if (string.IsNullOrEmpty(Mengeneinheit)) Mengeneinheit = HandelMengeneinheit;
            return true;
        }

        /// <summary>A purchase line is entered in the purchase unit of the document's supplier, where the supplier has the
        /// article (ELBELORArtikelLieferant: unit, factor to the base unit, decimals).</summary>
        private void LoadLieferantEinheit()
        {
            var man = Parent.Mandant;
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Einkaufsmengeneinheit, UmrechnungsfaktorEK, DezimalstellenEK FROM ELBELORArtikelLieferant WHERE Mandant = @m AND Lieferant = @l AND Artikelnummer = @a AND AuspraegungID = @v";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "l", Parent.A0Konto);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "a", Artikelnummer);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "v", AuspraegungsHandle);
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read() || r.IsDBNull(0)) return;
                    HandelMengeneinheit = r.GetString(0);
                    UmrechnungsfaktorHandelME = r.IsDBNull(1) ? 1m : ConversionHelper.ToDecimal(r.GetValue(1));
                    MengeHandelNks = r.IsDBNull(2) ? (short)0 : ConversionHelper.ToInt16(r.GetValue(2));
                }
            }
        }

        /// <summary>Units, conversion factors and decimals of the position's article (ELBELORArtikel).</summary>
        internal void LoadArtikelEinheiten()
        {
            var man = Parent?.Mandant;
            if (man == null || string.IsNullOrEmpty(Artikelnummer)) return;
            var where = "Mandant = " + man.Id + " AND Artikelnummer = '" + Artikelnummer.Replace("'", "''") + "'";
            Artikelgruppe = man.MainDevice.Lookup.GetString("Artikelgruppe", "ELBELORArtikel", where);
            if (!string.IsNullOrEmpty(Artikelgruppe) && man.MainDevice.Lookup.RowCount("*", "ELBELORArtikelgruppen", "Mandant = " + man.Id + " AND Artikelgruppe = '" + Artikelgruppe.Replace("'", "''") + "'") > 0)
            {
                var g = "Mandant = " + man.Id + " AND Artikelgruppe = '" + Artikelgruppe.Replace("'", "''") + "'";
                Vaterartikelgruppe = man.MainDevice.Lookup.GetString("VaterArtikelgruppe", "ELBELORArtikelgruppen", g);
                Hauptartikelgruppe = man.MainDevice.Lookup.GetString("Hauptartikelgruppe", "ELBELORArtikelgruppen", g);
            }
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenVK, VerpackungseinheitVK, UmrechnungsfaktorVPVK, UmrechnungsFaktorLME, DezimalstellenLager, Chargenpflicht FROM ELBELORArtikel WHERE Mandant = @m AND Artikelnummer = @a";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "a", Artikelnummer);
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) return;
                    BasisMengeneinheit = r.IsDBNull(0) ? null : r.GetString(0);
                    MengeBasisNks = r.IsDBNull(1) ? (short)0 : ConversionHelper.ToInt16(r.GetValue(1));
                    HandelMengeneinheit = r.IsDBNull(2) ? BasisMengeneinheit : r.GetString(2);
                    UmrechnungsfaktorHandelME = r.IsDBNull(3) ? 1m : ConversionHelper.ToDecimal(r.GetValue(3));
                    MengeHandelNks = r.IsDBNull(4) ? (short)0 : ConversionHelper.ToInt16(r.GetValue(4));
                    VKVerpackungsMengeneinheit = r.IsDBNull(5) ? null : r.GetString(5);
                    VKUmrechnungsfaktorVerpackungsME = r.IsDBNull(6) ? 1m : ConversionHelper.ToDecimal(r.GetValue(6));
                    UmrechnungsfaktorLagerME = r.IsDBNull(7) ? 1m : ConversionHelper.ToDecimal(r.GetValue(7));
                    MengeLagerNks = r.IsDBNull(8) ? (short)0 : ConversionHelper.ToInt16(r.GetValue(8));
                    VKMengeVerpackungNks = MengeHandelNks;
                    // the line's batch obligation is its article's
                    ChargenPflicht = r.IsDBNull(9) ? (short)0 : ConversionHelper.ToInt16(r.GetValue(9));
                }
            }
        }

        private decimal Faktor()
        {
            switch (Mengenart)
            {
                case ArtikelMengenart.Basismengenart: return 1m;
                case ArtikelMengenart.Lagermengenart: return UmrechnungsfaktorLagerME == 0 ? 1m : UmrechnungsfaktorLagerME;
                case ArtikelMengenart.Verpackungsmengenart: return (UmrechnungsfaktorHandelME == 0 ? 1m : UmrechnungsfaktorHandelME) * (VKUmrechnungsfaktorVerpackungsME == 0 ? 1m : VKUmrechnungsfaktorVerpackungsME);
                default: return UmrechnungsfaktorHandelME == 0 ? 1m : UmrechnungsfaktorHandelME;
            }
        }

        /// <summary>Base quantity from Menge.</summary>
        public void RefreshBasismenge(bool runden = true, int modus = 0) => MengeBasis = Math.Round(Menge * Faktor(), MengeBasisNks);

        /// <summary>Menge from the base quantity.</summary>
        public void RefreshMenge(bool runden, int modus = 0) => Menge = Math.Round(MengeBasis / Faktor(), MengeHandelNks);

        /// <summary>Menge of the position's quantity kind for a base quantity.</summary>
        public decimal get_MengeMitMengenart(decimal mengeBasis, short nks) => Math.Round(mengeBasis / Faktor(), nks);

        /// <summary>Menge of the position's quantity kind for a base quantity, rounded to its decimals when asked (015).</summary>
        public decimal MengeMitMengenart(decimal mengeBasis, ArtikelMengenart mengenart, bool runden) => runden ? Math.Round(mengeBasis / Faktor(), MengeHandelNks) : mengeBasis / Faktor();

        public void Calculate()
        {
            RabattBetrag = Math.Round(Menge * Einzelpreis * Rabatt / 100m, 2);
            Gesamtpreis = Math.Round(Menge * Einzelpreis, 2) - RabattBetrag;
        }

        /// <summary>Gross profit: total price less the average purchase price of the base quantity.</summary>
        public void CalculateRoherloes() => VKRoherloes = Gesamtpreis - Math.Round(VKMittlererEKPreis * MengeBasis, 2);

        public decimal RabattBetrag { get; set; }
        public bool VKIstRabattfaehig { get; set; } = true;
        public decimal VKMittlererEKPreis { get; set; }
        /// <summary>Net total in the document's currency.</summary>
        public decimal GesamtpreisIntern => Gesamtpreis;
        /// <summary>Article group of the position's article, its parent group and main group (ELBELORArtikelgruppen).</summary>
        public string Artikelgruppe { get; set; }
        public string Vaterartikelgruppe { get; set; }
        public string Hauptartikelgruppe { get; set; }

        public void RefreshArtikelpreis() { }
        public void RefreshMittlererEKPreis() { }

        public object get_UserDefinedProperty(string name) => UserProperties[name]?.Value;
        /// <summary>UserDefinedProperty(name) (VB): the value of a user field of the position.</summary>
        public UserPropertyAccessor UserDefinedProperty => new UserPropertyAccessor(UserProperties);

        public void SetUserDefinedProperty(string name, object value) => set_UserProperty(name, value);

        public void set_UserProperty(string name, object value)
        {
            var f = UserProperties[name];
            if (f == null) UserProperties.Add(f = new UserDefinedField(name, name, 0, false, null, true, null));
            f.Value = value;
        }

        public BelegStuecklisteCollection CloneDataStuecklisteToStueckliste(BelegStuecklisteCollection quelle)
        {
            var c = new BelegStuecklisteCollection();
            if (quelle != null) c.AddRange(quelle);
            return c;
        }

        /// <summary>A copy of this position for document <paramref name="ziel"/> (new handle on save).</summary>
        internal BelegPosition CloneTo(Beleg ziel)
        {
            var p = (BelegPosition)MemberwiseClone();
            p.Parent = ziel;
            p.Handle = 0;
            p.CollectionKey = System.Guid.NewGuid().ToString("N");
            if (Lagerplatz != null && Lagerplatz.Count == 0) p.Lagerplatz = new LagerPositionCollection();
            return p;
        }
        public Renlarex.OfficeLine.Wawi.Tools.Artikelart Artikelart { get; set; }
        public int BelegHandle { get; set; }
        public string Bezeichnung2 { get; set; } = string.Empty;
        public short ChargenPflicht { get; set; }
        public string Entnahmeverfahren { get; set; } = string.Empty;
        public Renlarex.OfficeLine.Wawi.Tools.Erfassungsart Erfassungsart { get; set; }
        /// <summary>The position kinds under the numbers of Erfassungsart (019: BelPosStId for Artikel, the EK tables for Einkauf).</summary>
        public enum Erfassungsarten
        {
            Artikel = 4000,
            Einkauf = 4100,
        }
        public string Kostenstelle { get; set; } = string.Empty;
        public string Kostentraeger { get; set; } = string.Empty;
        public bool HatChargenPflicht { get; set; }
        // members the availability check (101) reads: save state of the line (Neu/None until saved), variant, tax class,
        // a purchase line with a delivery notice
        public Renlarex.OfficeLine.Wawi.Tools.BelegSpeicherstatus Speicherstatus { get; set; }
        public string Variante { get; set; } = string.Empty;
        public short Steuerklasse { get; set; }
        public bool EKHatLieferavis { get; set; }
        /// <summary>The delivery-status warnings of the line's article (e.g. blocked for delivery); the stand-in's articles carry
        /// no delivery status, so there are none (102).</summary>
        public string CheckLieferstatus(BelegPosition position) => string.Empty;
        public string CheckLieferstatus(BelegPosition position, int mengeBasis, bool mitMeldung) => string.Empty;
        /// <summary>Asks the user (message <paramref name="messageNumber"/> with its arguments); headless the question and the
        /// default answer (yes) are written to the console like the engine's other questions (102).</summary>
        public bool ConfirmMessage(int messageNumber, Renlarex.OfficeLine.Shared.AccessModus modus, params string[] args)
            => new Renlarex.OfficeLine.Wawi.Basic.Message().DoMessageBox(messageNumber, string.Join(" ", args), 6) == 6;
        public bool HatLagerplatzzuordnung { get; set; }
        public bool HatArtikelLagerplatzzuordnung { get; set; }
        /// <summary>Sets the quantity kind with the trade and packaging conversion factors (074).</summary>
        public void SetMengeart(ArtikelMengenart mengenart, decimal umrechnungsfaktorHandelME, decimal umrechnungsfaktorVerpackungsME)
        {
            Mengenart = mengenart;
            UmrechnungsfaktorHandelME = umrechnungsfaktorHandelME;
            VKUmrechnungsfaktorVerpackungsME = umrechnungsfaktorVerpackungsME;
        }
        /// <summary>The storage entries as loaded (074 clears them with Lagerplatz).</summary>
        public LagerPositionCollection LagerplatzLoad { get; set; } = new LagerPositionCollection();
        /// <summary>The bill of materials is stored again on save.</summary>
        public bool IstDirtyStueckliste { get; private set; }
        public void SetIstDirtyStueckliste() => IstDirtyStueckliste = true;
        public void set_UserDefinedProperty(string name, object value) => set_UserProperty(name, value);
        /// <summary>A copy of the position's data for the same document.</summary>
        public BelegPosition CloneData() => CloneTo(Parent);
        /// <summary>The framework contract quantity follows the position quantity.</summary>
        public void ChangeMengeRAV(decimal menge) => Menge = menge;
        public bool HatSeriennummernPflicht { get; set; }
        public bool IstEinzelpreisManuell { get; set; }
        public int Preiseinheit { get; set; }
        // the price is per Preisquotient units: 1 unless a price unit says otherwise (057 divides by it)
        public int Preisquotient { get; set; } = 1;
        public short SeriennummernPflicht { get; set; }
        public decimal VKRoherloes { get; set; }
        // members used by the Wawi extension (169) when it copies order positions into a document
        /// <summary>The process position this position writes to (new handle after transform).</summary>
        public int VorgangspositionsHandleNew { get; set; }
        /// <summary>Copies the data of <paramref name="quelle"/> into this position (parent, handle and key stay).</summary>
        public void CopyData(BelegPosition quelle)
        {
            foreach (var p in typeof(BelegPosition).GetProperties())
                if (p.CanWrite && p.GetSetMethod() != null && p.GetIndexParameters().Length == 0 && p.Name != nameof(Parent) && p.Name != nameof(Handle))
                    p.SetValue(this, p.GetValue(quelle));
        }
        public void SetVorgangPositionHandle(int handle) => VorgangspositionsHandle = handle;
        public void SetVorgangPositionHandleNew(int handle) => VorgangspositionsHandleNew = handle;
        /// <summary>Links this position to process position <paramref name="handle"/> with its whole quantity.</summary>
        public void SetVorgangspositionsReferenz(int handle)
        {
            VorgangspositionsHandle = handle;
            VorgangspositionsReferenzen.Add(new BelegVorgangspositionsReferenz { ReferenzEbene1 = handle, Menge = Menge, MengeBasis = MengeBasis });
        }
        /// <summary>The tax period of the position: the document's; the stand-in keeps no tax periods.</summary>
        public void SetSteuerperiode() { }
        /// <summary>The tax code the position had before any change.</summary>
        public short GetOriginalSteuercode() => SteuercodeOld != 0 ? SteuercodeOld : Steuercode;
        /// <summary>The tax code of a parts-list position: the stand-in keeps the position's own.</summary>
        public void SetOriginalSteuercodeStueckliste(BelegStuecklisteCollection stueckliste) { }
        // purchase reference data and unit text of the supplier order unit (056)
        public bool HatLieferantenzuordnung { get; set; }
        public string EKBestellnummer { get; set; } = string.Empty;
        public string EKReferenzbezeichnung1 { get; set; } = string.Empty;
        public string EKReferenzbezeichnung2 { get; set; } = string.Empty;
        public string UmrechnungstextBasisHandel { get; set; } = string.Empty;
        /// <summary>Display text of the position's variant (ELBELORVariantenAnzeigeTexte); empty without one.</summary>
        private string _auspraegungText;
        /// <summary>The variant's text: as loaded with the document, else the article variant's text.</summary>
        public string AuspraegungText
        {
            get => _auspraegungText ?? (AuspraegungsHandle > 0 && Parent?.Mandant != null ? Parent.Mandant.WawiMethods.GetArtikelVariantenText(AuspraegungsHandle) : string.Empty);
            set => _auspraegungText = value;
        }
        /// <summary>Changes the kind of the position; a position that is no longer an article keeps only its texts.</summary>
        public void ChangePositionstyp(Positionstyp positionstyp)
        {
            Positionstyp = positionstyp;
            if (positionstyp == Positionstyp.Artikel) return;
            Artikelnummer = null;
            AuspraegungsHandle = 0;
            Menge = MengeBasis = Einzelpreis = Gesamtpreis = 0m;
        }
        /// <summary>A copy of this position as a new line of the same document (new handle on save); the copy's add-on
        /// properties (GARRITIXProperties) are its own, empty (019 moves pallets to it).</summary>
        public BelegPosition Clone()
        {
            var p = CloneTo(Parent);
            p.GARRITIXProperties = new ParameterBag();
            return p;
        }
    }
}
