// Stand-in for the Renlarex host: the stock assistant (Lagerassistent) of a stock booking, with the article it books
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine). Save keeps its places, batches and serial numbers under its Guid in
// the company database (ELBELORLagerassistent, ELBELORLagerassistentDaten); Load reads them back.
using System;
using System.Data;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class LagerassistentHandler
    {
        // kinds of the stored detail rows
        private const short ArtPlatz = 0, ArtPlatzZuordnung = 1, ArtChargeEntnahme = 2, ArtChargeZugang = 3, ArtSerienNrEntnahme = 4, ArtSerienNrZugang = 5;

        public LagerassistentHandler() { }

        public LagerassistentHandler(Mandant mandant)
        {
            Mandant = mandant;
        }

        public Mandant Mandant { get; }
        public ArtikelData ArtikelData { get; set; } = new ArtikelData();
        public Guid LagerassistentGuid { get; set; }
        public DialogModusDetails DialogModus { get; } = new DialogModusDetails();
        public LagerassistentLagerData LagerData { get; } = new LagerassistentLagerData();
        public LagerAufruferData LagerAufruferData { get; } = new LagerAufruferData();
        public LagerassistentMengenUmrechnung MengenUmrechnung { get; } = new LagerassistentMengenUmrechnung();

        /// <summary>The article the assistant books, with its storage-place assignment flag (ELBELORArtikel.Lagerplatzzuordnung).</summary>
        public void InitArtikelData(string artikelnummer, int auspraegungId)
        {
            ArtikelData = new ArtikelData { Artikelnummer = artikelnummer, AuspraegungId = auspraegungId };
            using (var cmd = Command("SELECT Lagerplatzzuordnung FROM ELBELORArtikel WHERE Mandant = @man AND Artikelnummer = @art", "man", Mandant.Id, "art", artikelnummer))
                ArtikelData.Lagerplatzzuordnung = ConversionHelper.ToBoolean(cmd.ExecuteScalar());
        }

        /// <summary>The places the article has stock on (ELBELORLagerplatzbestaende), each once, as the assistant's places.</summary>
        public void InitLagerzuordnungDefault()
        {
            LagerData.Lagerplaetze.Clear();
            using (var cmd = Command("SELECT BestandsID, PlatzID, Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = @man AND Artikelnummer = @art AND AuspraegungID = @ausp",
                "man", Mandant.Id, "art", ArtikelData.Artikelnummer, "ausp", ArtikelData.AuspraegungId))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    int platz = ConversionHelper.ToInt32(r["PlatzID"]);
                    var pos = LagerData.Lagerplaetze.Find(p => p.PlatzHandle == platz);
                    if (pos == null)
                        LagerData.Lagerplaetze.Add(new LagerPosition { PlatzHandle = platz, BestandsHandle = ConversionHelper.ToInt32(r["BestandsID"]), Bestand = ConversionHelper.ToDecimal(r["Bestand"]) });
                    else
                        pos.Bestand += ConversionHelper.ToDecimal(r["Bestand"]);
                }
        }

        /// <summary>Adds the position to the entry of its place in <paramref name="lagerplaetze"/> (a new entry when the place is
        /// not there yet) and returns that entry.</summary>
        public LagerPosition LagerplaetzeAddLagerPos(LagerPositionCollection lagerplaetze, LagerPosition lagerPos)
        {
            var vorhanden = lagerplaetze.Find(p => p.PlatzHandle == lagerPos.PlatzHandle);
            if (vorhanden == null)
            {
                lagerplaetze.Add(lagerPos);
                return lagerPos;
            }
            if (vorhanden.BestandsHandle == 0) vorhanden.BestandsHandle = lagerPos.BestandsHandle;
            if (string.IsNullOrEmpty(vorhanden.Kurzbezeichnung)) vorhanden.Kurzbezeichnung = lagerPos.Kurzbezeichnung;
            return vorhanden.Merge(lagerPos);
        }

        /// <summary>Reads the assistant stored under <see cref="LagerassistentGuid"/>; an unknown Guid leaves it empty.</summary>
        public void Load()
        {
            string id = LagerassistentGuid.ToString();
            using (var cmd = Command("SELECT * FROM ELBELORLagerassistent WHERE Guid = @id", "id", id))
            using (var r = cmd.ExecuteReader())
                if (r.Read())
                {
                    ArtikelData.Artikelnummer = ConversionHelper.ToString(r["Artikelnummer"]);
                    ArtikelData.AuspraegungId = ConversionHelper.ToInt32(r["AuspraegungID"]);
                    ArtikelData.Lagerplatzzuordnung = ConversionHelper.ToBoolean(r["Lagerplatzzuordnung"]);
                    LagerData.LagerplatzHerkunftHandle = ConversionHelper.ToInt32(r["LagerplatzHerkunft"]);
                    LagerData.LagerplatzZielHandle = ConversionHelper.ToInt32(r["LagerplatzZiel"]);
                    LagerAufruferData.MengeGesamtLME = ConversionHelper.ToDecimal(r["MengeGesamtLME"]);
                }
            LagerData.Lagerplaetze.Clear();
            LagerData.LagerplaetzeZuordnungEntnahme.Clear();
            LagerData.ChargenEntnahme.Clear();
            LagerData.ChargenZugang.Clear();
            LagerData.SeriennummernEntnahme.Clear();
            LagerData.SeriennummernZugang.Clear();
            using (var cmd = Command("SELECT * FROM ELBELORLagerassistentDaten WHERE Guid = @id ORDER BY ID", "id", id))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    short art = ConversionHelper.ToInt16(r["Art"]);
                    int platz = ConversionHelper.ToInt32(r["PlatzHandle"]);
                    string kurz = ConversionHelper.ToString(r["Kurzbezeichnung"]);
                    int bestand = ConversionHelper.ToInt32(r["BestandsHandle"]);
                    switch (art)
                    {
                        case ArtPlatz:
                        case ArtPlatzZuordnung:
                            var pos = new LagerPosition { PlatzHandle = platz, Kurzbezeichnung = kurz, BestandsHandle = bestand, Menge = ConversionHelper.ToDecimal(r["Menge"]), MengeBasis = ConversionHelper.ToDecimal(r["MengeBasis"]) };
                            (art == ArtPlatz ? LagerData.Lagerplaetze : LagerData.LagerplaetzeZuordnungEntnahme).Add(pos);
                            break;
                        case ArtChargeEntnahme:
                        case ArtChargeZugang:
                            var charge = new ChargenPosition { Charge = ConversionHelper.ToString(r["Charge"]), Menge = ConversionHelper.ToDecimal(r["Menge"]), PlatzHandle = platz, Kurzbezeichnung = kurz,
                                Verfallsdatum = r["Verfallsdatum"] is DBNull ? DateTime.MinValue : ConversionHelper.ToDateTime(r["Verfallsdatum"]) };
                            (art == ArtChargeEntnahme ? LagerData.ChargenEntnahme : LagerData.ChargenZugang).Add(charge);
                            break;
                        default:
                            var snr = new SeriennummerPosition { Seriennummer = ConversionHelper.ToString(r["Seriennummer"]), PlatzHandle = platz, Kurzbezeichnung = kurz, BestandsHandle = bestand };
                            if (!(r["Timestamp"] is DBNull)) snr.Bag.StringValues["Timestamp"] = ConversionHelper.ToString(r["Timestamp"]);
                            (art == ArtSerienNrEntnahme ? LagerData.SeriennummernEntnahme : LagerData.SeriennummernZugang).Add(snr);
                            break;
                    }
                }
        }

        /// <summary>Stores the assistant under its Guid (a new Guid on the first save), replacing what was stored before.</summary>
        public void Save()
        {
            if (LagerassistentGuid == Guid.Empty) LagerassistentGuid = Guid.NewGuid();
            string id = LagerassistentGuid.ToString();
            using (var cmd = Command("DELETE FROM ELBELORLagerassistentDaten WHERE Guid = @id", "id", id)) cmd.ExecuteNonQuery();
            using (var cmd = Command("DELETE FROM ELBELORLagerassistent WHERE Guid = @id", "id", id)) cmd.ExecuteNonQuery();
            using (var cmd = Command("INSERT INTO ELBELORLagerassistent (Guid, Mandant, Artikelnummer, AuspraegungID, Lagerplatzzuordnung, LagerplatzHerkunft, LagerplatzZiel, MengeGesamtLME) VALUES (@id, @man, @art, @ausp, @lpz, @herkunft, @ziel, @menge)",
                "id", id, "man", Mandant.Id, "art", ArtikelData.Artikelnummer, "ausp", ArtikelData.AuspraegungId, "lpz", ArtikelData.Lagerplatzzuordnung ? -1 : 0,
                "herkunft", LagerData.LagerplatzHerkunftHandle, "ziel", LagerData.LagerplatzZielHandle, "menge", LagerAufruferData.MengeGesamtLME))
                cmd.ExecuteNonQuery();
            foreach (var p in LagerData.Lagerplaetze) SaveRow(id, ArtPlatz, p.PlatzHandle, p.Kurzbezeichnung, p.BestandsHandle, null, null, p.Menge, p.MengeBasis, null, null);
            foreach (var p in LagerData.LagerplaetzeZuordnungEntnahme) SaveRow(id, ArtPlatzZuordnung, p.PlatzHandle, p.Kurzbezeichnung, p.BestandsHandle, null, null, p.Menge, p.MengeBasis, null, null);
            foreach (var c in LagerData.ChargenEntnahme) SaveRow(id, ArtChargeEntnahme, c.PlatzHandle, c.Kurzbezeichnung, 0, c.Charge, null, c.Menge, 0, c.Verfallsdatum, null);
            foreach (var c in LagerData.ChargenZugang) SaveRow(id, ArtChargeZugang, c.PlatzHandle, c.Kurzbezeichnung, 0, c.Charge, null, c.Menge, 0, c.Verfallsdatum, null);
            foreach (var s in LagerData.SeriennummernEntnahme) SaveRow(id, ArtSerienNrEntnahme, s.PlatzHandle, s.Kurzbezeichnung, s.BestandsHandle, null, s.Seriennummer, 1, 0, null, s.Bag.ExistParameter("Timestamp") ? s.Bag.StringValues["Timestamp"] : null);
            foreach (var s in LagerData.SeriennummernZugang) SaveRow(id, ArtSerienNrZugang, s.PlatzHandle, s.Kurzbezeichnung, s.BestandsHandle, null, s.Seriennummer, 1, 0, null, s.Bag.ExistParameter("Timestamp") ? s.Bag.StringValues["Timestamp"] : null);
        }

        private void SaveRow(string id, short art, int platz, string kurz, int bestand, string charge, string seriennummer, decimal menge, decimal mengeBasis, DateTime? verfallsdatum, string timestamp)
        {
            using (var cmd = Command("INSERT INTO ELBELORLagerassistentDaten (Guid, Art, PlatzHandle, Kurzbezeichnung, BestandsHandle, Charge, Seriennummer, Menge, MengeBasis, Verfallsdatum, Timestamp) VALUES (@id, @art, @platz, @kurz, @bestand, @charge, @snr, @menge, @basis, @verfall, @ts)",
                "id", id, "art", art, "platz", platz, "kurz", kurz, "bestand", bestand, "charge", charge, "snr", seriennummer, "menge", menge, "basis", mengeBasis,
                "verfall", verfallsdatum.HasValue && verfallsdatum.Value != DateTime.MinValue ? (object)verfallsdatum.Value : null, "ts", timestamp))
                cmd.ExecuteNonQuery();
        }

        private IDbCommand Command(string sql, params object[] nameValues)
        {
            var cmd = Mandant.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand();
            cmd.Transaction = Mandant.MainDevice.ConnectionAdoNet.RealTransaction;
            cmd.CommandText = sql;
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = (string)nameValues[i];
                p.Value = nameValues[i + 1] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }
    }
}
