// Stand-in for the Renlarex host: a production order (FA) read from ELBELORPpsFaBelege with its positions,
// and its sub-assembly orders (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg).
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class Beleg
    {
        private Mandant _mandant;
        /// <summary>EntityExt.Attach: binds an order made without a company to it.</summary>
        internal void Attach(Mandant mandant) { if (_mandant == null) _mandant = mandant; }
        public string Kostenstelle { get; set; } = string.Empty;
        public string Kostentraeger { get; set; } = string.Empty;

        public Beleg(Mandant mandant) { _mandant = mandant; }
        public Beleg() { }

        public bool IstBegonnen { get; set; }
        public bool IstEingelastet { get; set; }

        public int BelegHandle { get; set; }
        /// <summary>The handle of an order not saved yet.</summary>
        public int BelegHandleIntern { get; set; }
        /// <summary>The handles of the positions removed since loading, as a list of the expression parser (Expression.Count/Parse).</summary>
        public string PositionenDeleted { get; set; } = string.Empty;
        public int StrukturHandle { get; set; }
        public string Artikelnummer { get; set; } = string.Empty;
        public int AuspraegungsHandle { get; set; }
        public int PlatzHandle { get; set; }
        public string Fertigungsart { get; set; } = string.Empty;
        public decimal Sollmenge { get; set; }
        public decimal Fertigungsmenge { get; set; }
        public decimal IstMenge { get; set; }
        public bool IstAktiv { get; set; }
        public bool IstBeendet { get; set; }
        /// <summary>The user who created the order (AngelegtVon).</summary>
        public string AngelegtVon { get; set; } = string.Empty;
        public BelegPositionCollection Positionen { get; } = new BelegPositionCollection();
        /// <summary>The sub-assembly orders (same structure) when loaded with them.</summary>
        public BelegCollection Belege { get; } = new BelegCollection();
        /// <summary>The order's originators (ELBELORPpsFaBelegeBedarfVerursacher), read by Load, written by Save.</summary>
        public BelegVerursacherCollection VerursacherCollection { get; set; } = new BelegVerursacherCollection();
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public string Variante { get; set; } = string.Empty;
        public string Bezeichnung1 { get; set; } = string.Empty;
        public string Bezeichnung2 { get; set; } = string.Empty;
        public string Matchcode { get; set; } = string.Empty;
        public string DimensionsText { get; set; } = string.Empty;
        public string Zeichnungsnummer { get; set; } = string.Empty;
        public string Memo { get; set; } = string.Empty;
        public DateTime SollStarttermin { get; set; }
        public DateTime SollEndtermin { get; set; }
        public short TerminierungsArt { get; set; }
        public bool LossgroessenBeachten { get; set; }
        public string GeaendertVon { get; set; } = string.Empty;
        public DateTime GeaendertAm { get; set; }
        public short Belegjahr { get; set; }
        public int Belegnummer { get; set; }
        /// <summary>The demand originator of the order (a sales document position: VerursacherHandle = its BelPosID).</summary>
        public Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher VerursacherTyp { get; set; }
        public int VerursacherHandle { get; set; }
        /// <summary>The order's user-defined fields (USER_ columns of ELBELORPpsFaBelege), read by Load.</summary>
        public UserDefinedFieldCollection UserDefinedFields { get; } = new UserDefinedFieldCollection();
        /// <summary>UserDefinedField(name): the value of the user-defined field <paramref name="name"/>, which VB reads and sets.</summary>
        public Renlarex.OfficeLine.Wawi.BelegEngine.UserPropertyAccessor UserDefinedField => new Renlarex.OfficeLine.Wawi.BelegEngine.UserPropertyAccessor(UserDefinedFields);
        /// <summary>The indexed UserDefinedField in the form C# callers write it (101); setting a field it does not have adds it.</summary>
        public object get_UserDefinedField(string name) => UserDefinedFields[name]?.Value;
        public void set_UserDefinedField(string name, object value)
        {
            var f = UserDefinedFields[name];
            if (f == null) UserDefinedFields.Add(f = new UserDefinedField(name, name, 0, false, null, true, null));
            f.Value = value;
        }
        /// <summary>Marks the order for deletion: its Save then deletes it (with its positions) instead of writing it.</summary>
        public void Delete() => Deleted = true;
        public bool Deleted { get; private set; }
        public ParameterBag GarritixProperties { get; set; } = new ParameterBag();
        /// <summary>Values the caller carries with the order (the host keeps them, nothing reads them).</summary>
        public ParameterBag Bag { get; set; } = new ParameterBag();
        /// <summary>Check the capacity load when scheduling (the stand-in schedules without capacities).</summary>
        public bool KapazitaetsBelegungPruefen { get; set; }

        public void Initialize()
        {
            Positionen.Clear();
            PositionenDeleted = string.Empty;
            Belege.Clear();
            VerursacherCollection.Clear();
            Errors.Clear();
            // a new order has every user-defined field of its table, without a value
            UserDefinedFields.Clear();
            if (_mandant != null)
                foreach (var column in Renlarex.OfficeLine.Data.Entities.EntityItem.TableColumns(_mandant.MainDevice.GenericConnection, "ELBELORPpsFaBelege"))
                    if (column.StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                        UserDefinedFields.Add(new UserDefinedField(column, column, 0, false, null, true, null));
        }

        public bool Load(int belegHandle) => Load(belegHandle, false);

        /// <summary>
        /// Writes the order head set on this object as a new production order (ELBELORPpsFaBelege) under a new BelID
        /// (its own structure); false with Errors when the article is unknown. Sub-assembly orders
        /// (<paramref name="mitUnterbaugruppen"/>) come from the positions of the bill of resources, which the stand-in
        /// does not keep: none are made.
        /// </summary>
        public bool Create(bool mitUnterbaugruppen, bool mitTransaktion)
        {
            Errors.Clear();
            if (!_mandant.MainDevice.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", "Mandant = " + _mandant.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(Artikelnummer)))
            {
                Errors.AppendError(5100, "Artikel " + Artikelnummer + " ist nicht vorhanden.");
                return false;
            }
            BelegHandle = _mandant.MainDevice.GetTan("ELBELORPpsFaBelege", _mandant.Id);
            StrukturHandle = BelegHandle;
            if (PlatzHandle == 0) PlatzHandle = _mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORArtikel", "Mandant = " + _mandant.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(Artikelnummer));
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(
                "INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Variante, AuspraegungID, PlatzID, Bezeichnung1, Bezeichnung2, Matchcode, Memo, Zeichnungsnummer, DimText, "
                + "Terminierung, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, Aktiv, AngelegtVon, AngelegtAm) "
                + "VALUES (@id, @man, @id, @jahr, @id, @artikel, @variante, @auspraegung, @platz, @bez1, @bez2, @matchcode, @memo, @zeichnung, @dim, @term, @soll, @fertigung, 0, @start, @ende, -1, @von, @am)");
            cmd.AppendInParameter("id", typeof(int), BelegHandle);
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("jahr", typeof(short), (short)SollStarttermin.Year);
            cmd.AppendInParameter("artikel", typeof(string), Artikelnummer);
            cmd.AppendInParameter("variante", typeof(string), Variante);
            cmd.AppendInParameter("auspraegung", typeof(int), AuspraegungsHandle);
            cmd.AppendInParameter("platz", typeof(int), PlatzHandle);
            cmd.AppendInParameter("bez1", typeof(string), Bezeichnung1);
            cmd.AppendInParameter("bez2", typeof(string), Bezeichnung2);
            cmd.AppendInParameter("matchcode", typeof(string), Matchcode);
            cmd.AppendInParameter("memo", typeof(string), Memo);
            cmd.AppendInParameter("zeichnung", typeof(string), Zeichnungsnummer);
            cmd.AppendInParameter("dim", typeof(string), DimensionsText);
            cmd.AppendInParameter("term", typeof(short), TerminierungsArt);
            cmd.AppendInParameter("soll", typeof(decimal), Sollmenge);
            cmd.AppendInParameter("fertigung", typeof(decimal), Fertigungsmenge);
            cmd.AppendInParameter("start", typeof(DateTime), SollStarttermin);
            cmd.AppendInParameter("ende", typeof(DateTime), SollEndtermin);
            cmd.AppendInParameter("von", typeof(string), _mandant.Benutzer.Name);
            cmd.AppendInParameter("am", typeof(DateTime), DateTime.Now);
            cmd.ExecuteNonQuery();
            IstAktiv = true;
            return true;
        }

        /// <summary>Reads the order and its positions; false (and an error) when it does not exist.</summary>
        public bool Load(int belegHandle, bool mitUnterbaugruppen)
        {
            Initialize();
            var conn = _mandant.MainDevice.GenericConnection;
            using (var r = conn.ExecuteReader("SELECT * FROM ELBELORPpsFaBelege WHERE Mandant = " + _mandant.Id + " AND BelID = " + belegHandle))
            {
                if (!r.Read())
                {
                    Errors.AppendError(5100, "Fertigungsauftrag " + belegHandle + " ist nicht vorhanden.");
                    return false;
                }
                BelegHandle = belegHandle;
                StrukturHandle = r.GetInt32("StrukturID");
                Artikelnummer = r.GetString("Artikelnummer");
                Variante = r.GetString("Variante");
                Bezeichnung1 = r.GetString("Bezeichnung1");
                Bezeichnung2 = r.GetString("Bezeichnung2");
                Matchcode = r.GetString("Matchcode");
                AuspraegungsHandle = r.GetInt32("AuspraegungID");
                PlatzHandle = r.GetInt32("PlatzID");
                Fertigungsart = r.GetString("Fertigungsart");
                Sollmenge = r.GetDecimal("Sollmenge");
                Fertigungsmenge = r.GetDecimal("Fertigungmenge");
                IstMenge = r.GetDecimal("Istmenge");
                SollStarttermin = ConversionHelper.ToDateTime(r["Sollstarttermin"]);
                SollEndtermin = ConversionHelper.ToDateTime(r["Sollendtermin"]);
                IstAktiv = ConversionHelper.IsNullValue(r["Aktiv"]) || r.GetDBBoolean("Aktiv");
                IstBeendet = r.GetDBBoolean("IstBeendet");
                AngelegtVon = r.GetString("AngelegtVon");
                IstBegonnen = !ConversionHelper.IsNullValue(r["IstBegonnen"]) && r.GetDBBoolean("IstBegonnen");
                IstEingelastet = !ConversionHelper.IsNullValue(r["IstEingelastet"]) && r.GetDBBoolean("IstEingelastet");
                Belegjahr = ConversionHelper.ToInt16(r["Belegjahr"]);
                Belegnummer = ConversionHelper.ToInt32(r["Belegnummer"]);
                Kostenstelle = ConversionHelper.ToString(r["Kostenstelle"]);
                Kostentraeger = ConversionHelper.ToString(r["Kostentraeger"]);
                VerursacherTyp = (Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher)ConversionHelper.ToInt16(r["VerursacherTyp"]);
                VerursacherHandle = ConversionHelper.ToInt32(r["VerursacherID"]);
                IstGesperrt = !ConversionHelper.IsNullValue(r["IstGesperrt"]) && r.GetDBBoolean("IstGesperrt");
                Aenderungsindex = ConversionHelper.ToInt16(r["AenderungsIndex"]);
                UserDefinedFields.Clear();
                for (int i = 0; i < r.FieldCount; i++)
                    if (r.GetName(i).StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                        UserDefinedFields.Add(new UserDefinedField(r.GetName(i), r.GetName(i), 0, false, null, true, null) { Value = r.IsDBNull(i) ? null : r.GetValue(i) });
            }
            using (var r = conn.ExecuteReader("SELECT * FROM ELBELORPpsFaBelegePositionen WHERE Mandant = " + _mandant.Id + " AND BelID = " + belegHandle + " ORDER BY Position, BelPosID"))
                while (r.Read()) Positionen.Add(new BelegPosition(r));
            foreach (var p in Positionen) p.LoadArbeitsgaenge(_mandant);
            using (var r = conn.ExecuteReader("SELECT * FROM ELBELORPpsFaBelegeBedarfVerursacher WHERE Mandant = " + _mandant.Id + " AND BelID = " + belegHandle))
                while (r.Read())
                    VerursacherCollection.Add(new BelegVerursacher { VerursacherTyp = (Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher)ConversionHelper.ToInt16(r["Verursachertyp"]),
                        VerursacherHandle = r.GetInt32("VerursacherID"), VerursacherSubHandle = r.GetInt32("VerursacherSubID"), ReferenzHandle = r.GetInt32("ReferenzID"), MengeBasis = r.GetDecimal("MengeBasis") });
            if (mitUnterbaugruppen && StrukturHandle != 0)
            {
                var ids = new List<int>();
                using (var r = conn.ExecuteReader("SELECT BelID FROM ELBELORPpsFaBelege WHERE Mandant = " + _mandant.Id + " AND StrukturID = " + StrukturHandle + " AND BelID <> " + belegHandle + " ORDER BY BelID"))
                    while (r.Read()) ids.Add(Convert.ToInt32(r.GetValue(0)));
                foreach (var id in ids)
                {
                    var sub = new Beleg(_mandant);
                    if (sub.Load(id, false)) Belege.Add(sub);
                }
                LinkUnterbaugruppen();
            }
            return true;
        }

        public bool BelegBeenden(int belegHandle, Mandant mandant) => BelegBeenden(belegHandle, mandant, false);

        /// <summary>Marks the order as ended (IstBeendet, actual end date).</summary>
        public bool BelegBeenden(int belegHandle, Mandant mandant, bool mitUnterbaugruppen)
        {
            var cmd = mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET IstBeendet = -1, Istendtermin = @ende WHERE Mandant = @man AND BelID = @id");
            cmd.AppendInParameter("ende", typeof(DateTime), DateTime.Now);
            cmd.AppendInParameter("man", typeof(short), mandant.Id);
            cmd.AppendInParameter("id", typeof(int), belegHandle);
            if (cmd.ExecuteNonQuery() == 0)
            {
                Errors.AppendError(5100, "Fertigungsauftrag " + belegHandle + " ist nicht vorhanden.");
                return false;
            }
            if (belegHandle == BelegHandle) IstBeendet = true;
            return true;
        }
    
        public void Recalc() => Recalc(false);
        public bool Einlasten() => Einlasten(false);

        /// <summary>Recalculates the target quantities of the positions from the order's production quantity
        /// (quantity per unit × Fertigungsmenge, once-only quantities as they are).</summary>
        public void Recalc(bool mitUnterbaugruppen)
        {
            foreach (var p in Positionen)
                p.Sollmenge = p.IstEinmalmenge != 0 ? p.Menge : p.Menge * Fertigungsmenge;
            if (mitUnterbaugruppen) foreach (var b in Belege) b.Recalc(false);
        }

        /// <summary>Schedules the order: without a capacity plan the end date is the start date.</summary>
        public bool Terminieren()
        {
            if (SollStarttermin == default(DateTime)) SollStarttermin = DateTime.Today;
            if (SollEndtermin < SollStarttermin) SollEndtermin = SollStarttermin;
            return true;
        }

        public bool Save() => Save(false);

        public bool Save(bool mitUnterbaugruppen, bool mitTransaktion) => Save(mitUnterbaugruppen);

        /// <summary>Writes the head (quantities, dates, texts), the positions (number, target quantity, storage place; new ones
        /// whole, removed ones deleted) and the originators back.</summary>
        public bool Save(bool mitUnterbaugruppen)
        {
            if (Deleted)
            {
                if (BelegHandle != 0)
                    foreach (var t in new[] { "ELBELORPpsFaBelegePositionen", "ELBELORPpsFaBelege" })
                    {
                        var dc = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("DELETE FROM " + t + " WHERE Mandant = @man AND BelID = @id");
                        dc.AppendInParameter("man", typeof(short), _mandant.Id);
                        dc.AppendInParameter("id", typeof(int), BelegHandle);
                        dc.ExecuteNonQuery();
                    }
                return true;
            }
            // a new order (no BelID yet) is written first
            if (BelegHandle == 0 && !Create(mitUnterbaugruppen, false)) return false;
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET Sollmenge = @soll, Fertigungmenge = @fert, Istmenge = @ist, Sollstarttermin = @start, Sollendtermin = @ende, "
                + "Artikelnummer = @art, Variante = @var, AuspraegungID = @aus, PlatzID = @platz, Bezeichnung1 = @bez1, Bezeichnung2 = @bez2, Matchcode = @mc WHERE Mandant = @man AND BelID = @id");
            cmd.AppendInParameter("soll", typeof(decimal), Sollmenge);
            cmd.AppendInParameter("fert", typeof(decimal), Fertigungsmenge);
            cmd.AppendInParameter("ist", typeof(decimal), IstMenge);
            cmd.AppendInParameter("start", typeof(DateTime), SollStarttermin);
            cmd.AppendInParameter("ende", typeof(DateTime), SollEndtermin);
            cmd.AppendInParameter("art", typeof(string), Artikelnummer);
            cmd.AppendInParameter("var", typeof(string), Variante);
            cmd.AppendInParameter("aus", typeof(int), AuspraegungsHandle);
            cmd.AppendInParameter("platz", typeof(int), PlatzHandle);
            cmd.AppendInParameter("bez1", typeof(string), Bezeichnung1);
            cmd.AppendInParameter("bez2", typeof(string), Bezeichnung2);
            cmd.AppendInParameter("mc", typeof(string), Matchcode);
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("id", typeof(int), BelegHandle);
            if (cmd.ExecuteNonQuery() == 0)
            {
                Errors.AppendError(5100, "Fertigungsauftrag " + BelegHandle + " ist nicht vorhanden.");
                return false;
            }
            foreach (var f in UserDefinedFields)
            {
                var uc = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET " + f.Name + " = @v WHERE Mandant = @man AND BelID = @id");
                uc.AppendInParameter("v", typeof(object), f.Value);
                uc.AppendInParameter("man", typeof(short), _mandant.Id);
                uc.AppendInParameter("id", typeof(int), BelegHandle);
                uc.ExecuteNonQuery();
            }
            // the positions removed since loading are deleted, a new one is written under a new BelPosID
            foreach (var h in PositionenDeleted.Split(';'))
                if (int.TryParse(h, out var deleted))
                {
                    var pd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("DELETE FROM ELBELORPpsFaBelegePositionen WHERE Mandant = @man AND BelPosID = @pos");
                    pd.AppendInParameter("man", typeof(short), _mandant.Id);
                    pd.AppendInParameter("pos", typeof(int), deleted);
                    pd.ExecuteNonQuery();
                }
            PositionenDeleted = string.Empty;
            short nummer = 0;
            foreach (var p in Positionen)
            {
                if (p.BelegPositionsHandle == 0) InsertPosition(p);
                // the positions are numbered in their order
                p.Position = ++nummer;
                var pc = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelegePositionen SET Position = @nr, Sollmenge = @soll, PlatzID = @platz WHERE Mandant = @man AND BelPosID = @pos");
                pc.AppendInParameter("nr", typeof(short), p.Position);
                pc.AppendInParameter("soll", typeof(decimal), p.Sollmenge);
                pc.AppendInParameter("platz", typeof(int), p.PlatzHandle);
                pc.AppendInParameter("man", typeof(short), _mandant.Id);
                pc.AppendInParameter("pos", typeof(int), p.BelegPositionsHandle);
                pc.ExecuteNonQuery();
                foreach (var f in p.UserDefinedPropertiesChanged)
                {
                    var uc = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelegePositionen SET " + f.Key + " = @v WHERE Mandant = @man AND BelPosID = @pos");
                    uc.AppendInParameter("v", f.Value?.GetType() ?? typeof(string), f.Value);
                    uc.AppendInParameter("man", typeof(short), _mandant.Id);
                    uc.AppendInParameter("pos", typeof(int), p.BelegPositionsHandle);
                    uc.ExecuteNonQuery();
                }
            }
            var dv = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("DELETE FROM ELBELORPpsFaBelegeBedarfVerursacher WHERE Mandant = @man AND BelID = @id");
            dv.AppendInParameter("man", typeof(short), _mandant.Id);
            dv.AppendInParameter("id", typeof(int), BelegHandle);
            dv.ExecuteNonQuery();
            foreach (var v in VerursacherCollection)
            {
                var vc = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("INSERT INTO ELBELORPpsFaBelegeBedarfVerursacher (Mandant, BelID, Verursachertyp, VerursacherID, VerursacherSubID, ReferenzID, MengeBasis) VALUES (@man, @id, @typ, @ver, @sub, @ref, @mb)");
                vc.AppendInParameter("man", typeof(short), _mandant.Id);
                vc.AppendInParameter("id", typeof(int), BelegHandle);
                vc.AppendInParameter("typ", typeof(short), (short)v.VerursacherTyp);
                vc.AppendInParameter("ver", typeof(int), v.VerursacherHandle);
                vc.AppendInParameter("sub", typeof(int), v.VerursacherSubHandle);
                vc.AppendInParameter("ref", typeof(int), v.ReferenzHandle);
                vc.AppendInParameter("mb", typeof(decimal), v.MengeBasis);
                vc.ExecuteNonQuery();
            }
            if (mitUnterbaugruppen) foreach (var b in Belege) b.Save(false);
            return true;
        }

        /// <summary>Writes a new position of the order (its values as BelegPosition reads them) under a new BelPosID.</summary>
        private void InsertPosition(BelegPosition p)
        {
            // the next number of the counter that no position of the company holds yet
            do
            {
                p.BelegPositionsHandle = _mandant.MainDevice.GetTan("ELBELORPpsFaBelegePositionen", _mandant.Id);
                var ec = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT COUNT(*) FROM ELBELORPpsFaBelegePositionen WHERE Mandant = @man AND BelPosID = @pos");
                ec.AppendInParameter("man", typeof(short), _mandant.Id);
                ec.AppendInParameter("pos", typeof(int), p.BelegPositionsHandle);
                if (ConversionHelper.ToInt32(ec.ExecuteScalar()) == 0) break;
            } while (true);
            p.BelegHandle = BelegHandle;
            var values = new object[] { "BelPosID", p.BelegPositionsHandle, "BelID", BelegHandle, "Mandant", _mandant.Id, "BelIDNachfolger", p.BelegHandleNachfolgerIntern,
                "RessourceTyp", p.RessourceTyp, "RessourceNummer", p.RessourceNummer, "AuspraegungID", p.AuspraegungsHandle, "Menge", p.Menge, "MengeNKS", p.MengeNks,
                "Umrechnungsfaktor", p.Umrechnungsfaktor, "IstEinmalmenge", p.IstEinmalmenge, "Fertigungmenge", p.Fertigungsmenge, "Istmenge", p.IstMenge, "Preis", p.Preis,
                "Materialteileart", p.Materialteileart, "Ruestzeittext", p.SollRuestzeitText, "Stueckzeittext", p.StueckzeitText, "Fremdfertiger", p.FremdfertigerKonto,
                "Leistungsgrad", p.Leistungsgrad, "Schwundart", p.Schwundart, "Schwund", p.Schwund, "Dimensionstext", p.Dimensionstext, "RessourceNummerAg", p.RessourceNummerAG,
                "Bedarfstermin", p.Bedarfstermin, "Stueckzeit", p.Stueckzeit, "Sollstarttermin", p.SollStarttermin, "Sollendtermin", p.SollEndtermin, "PositionExternAnzeige", p.PositionExternAnzeige };
            var names = Enumerable.Range(0, values.Length / 2).Select(i => (string)values[2 * i]).ToList();
            var ic = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("INSERT INTO ELBELORPpsFaBelegePositionen (" + string.Join(", ", names) + ") VALUES (@" + string.Join(", @", names) + ")");
            // a date not set is written as none
            for (int i = 0; i < names.Count; i++)
                ic.AppendInParameter(names[i], values[2 * i + 1]?.GetType() ?? typeof(string), values[2 * i + 1] is DateTime d && d == DateTime.MinValue ? null : values[2 * i + 1]);
            ic.ExecuteNonQuery();
            foreach (var f in p.UserProperties.Where(f => !p.UserDefinedPropertiesChanged.ContainsKey(f.Name))) p.UserDefinedPropertiesChanged[f.Name] = f.Value;
        }

        /// <summary>Loads the order into capacity planning (IstEingelastet, date of loading).</summary>
        public bool Einlasten(bool mitUnterbaugruppen)
        {
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET IstEingelastet = -1, IstEinlastungTermin = @t WHERE Mandant = @man AND BelID = @id");
            cmd.AppendInParameter("t", typeof(DateTime), DateTime.Now);
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("id", typeof(int), BelegHandle);
            cmd.ExecuteNonQuery();
            if (mitUnterbaugruppen) foreach (var b in Belege) b.Einlasten(false);
            return true;
        }

        /// <summary>Takes the order out of capacity planning again (IstEingelastet off).</summary>
        public bool EinlastenUndo()
        {
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET IstEingelastet = 0, IstEinlastungTermin = NULL WHERE Mandant = @man AND BelID = @id");
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("id", typeof(int), BelegHandle);
            cmd.ExecuteNonQuery();
            return true;
        }

        /// <summary>Reopens an ended order (IstBeendet off, IstReaktiviert on).</summary>
        public bool Reaktivieren(bool mitUnterbaugruppen, bool mitTransaktion, bool silent)
        {
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET IstBeendet = 0, IstReaktiviert = -1, Istendtermin = NULL WHERE Mandant = @man AND BelID = @id");
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("id", typeof(int), BelegHandle);
            if (cmd.ExecuteNonQuery() == 0)
            {
                Errors.AppendError(5100, "Fertigungsauftrag " + BelegHandle + " ist nicht vorhanden.");
                return false;
            }
            IstBeendet = false;
            if (mitUnterbaugruppen) foreach (var b in Belege) b.Reaktivieren(false, mitTransaktion, silent);
            return true;
        }

        /// <summary>A sub-assembly order: its demand comes from a material position of another production order (015).</summary>
        public bool IstUnterfertigungsauftrag => VerursacherTyp == Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.FertigungsauftragPosition;
        /// <summary>The order whose position this sub-assembly order makes (set when the structure is loaded), null for the top order.</summary>
        public Beleg ParentBeleg { get; set; }
        /// <summary>The handle of the parent's position this sub-assembly order makes (set with ParentBeleg).</summary>
        public int VerursacherPositionsHandleIntern { get; set; }
        /// <summary>Book the capacity load (dispatching) when the order is loaded into production.</summary>
        public bool EinlastenBelegungDispo { get; set; }
        public short Aenderungsindex { get; set; }
        public bool IstGesperrt { get; set; }

        /// <summary>Load with the order above it: mitOberbeleg also loads the order whose position makes this one
        /// (BelIDNachfolger), itself with its structure, and sets ParentBeleg.</summary>
        public bool Load(int belegHandle, bool mitUnterbaugruppen, bool mitOberbeleg)
        {
            if (!Load(belegHandle, mitUnterbaugruppen)) return false;
            if (!mitOberbeleg) return true;
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT BelID, BelPosID FROM ELBELORPpsFaBelegePositionen WHERE Mandant = @man AND BelIDNachfolger = @id AND BelID <> @id");
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("id", typeof(int), belegHandle);
            int parentId = 0, parentPos = 0;
            using (var r = cmd.ExecuteReader())
                if (r.Read()) { parentId = r.GetInt32("BelID"); parentPos = r.GetInt32("BelPosID"); }
            if (parentId == 0) return true;
            var parent = new Beleg(_mandant);
            if (!parent.Load(parentId, false, true)) return true;
            ParentBeleg = parent;
            VerursacherPositionsHandleIntern = parentPos;
            return true;
        }

        /// <summary>Deletes the order (and with mitUnterbaugruppen its sub-assembly orders) from the database at once.</summary>
        public bool Delete(bool mitUnterbaugruppen) => Delete(mitUnterbaugruppen, false);

        public bool Delete(bool mitUnterbaugruppen, bool mitTransaktion)
        {
            if (mitUnterbaugruppen) foreach (var b in Belege) b.Delete(false, mitTransaktion);
            Delete();
            return Save(false);
        }

        /// <summary>Links each loaded sub-assembly order to the order and position that make it (ParentBeleg).</summary>
        private void LinkUnterbaugruppen()
        {
            var all = new List<Beleg> { this };
            all.AddRange(Belege);
            foreach (var sub in Belege)
                foreach (var b in all)
                    foreach (var p in b.Positionen)
                        if (b != sub && p.BelegHandleNachfolgerIntern == sub.BelegHandle)
                        {
                            sub.ParentBeleg = b;
                            sub.VerursacherPositionsHandleIntern = p.BelegPositionsHandle;
                        }
        }
}
}
