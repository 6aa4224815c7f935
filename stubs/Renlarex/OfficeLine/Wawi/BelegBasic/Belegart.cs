// Stand-in for the Renlarex host: a document type, a row of KHKVKBelegarten / KHKEKBelegarten (Renlarex.OfficeLine.Wawi.BelegBasic.Belegart).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public class Belegart
    {
        public Erfassungsart Erfassungsart { get; set; }
        public string Kennzeichen { get; set; }
        /// <summary>Sign of the document type in the revenue statistics (1, -1 for credit notes, 0 none).</summary>
        public short StatistikUmsatzWirkung { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>The name of the document type on reports.</summary>
        public string BezeichnungReport => Bezeichnung;
        public bool Initialbeleg { get; set; }
        /// <summary>A collective document type (015: then an MDE document's reference is not copied).</summary>
        public bool Sammelbeleg { get; set; }
        public string Nummernkreis { get; set; }
        public bool FibuUebergabe { get; set; }
        public short VKProjekt { get; set; }
        public bool Lagerbuchung { get; set; }
        /// <summary>The stock movement type of the document type's receipts.</summary>
        public string LagerbewegungsartPositiv { get; set; }
        public short LagerbuchungWirkung { get; set; }
        public short GleichgewichtsStatistik { get; set; }
        public bool GleichgewichtsStatistikBestellt { get; set; }
        public short GleichgewichtsStatistikBestelltWirkung { get; set; }
        public bool GleichgewichtsStatistikGeliefert { get; set; }
        public short GleichgewichtsStatistikGeliefertWirkung { get; set; }
        public bool GleichgewichtsStatistikBerechnet { get; set; }
        public short GleichgewichtsStatistikBerechnetWirkung { get; set; }
        public bool GleichgewichtsStatistikRetour { get; set; }
        public bool GleichgewichtsStatistikKommissionGeliefert { get; set; }
        /// <summary>Sign of a return in the balance statistics (column GGRetourWirkung).</summary>
        public short GleichgewichtsStatistikRetourWirkung { get; set; }

        /// <summary>The user fields (USER_* columns) of the document type's row in KHKEKBelegarten / KHKVKBelegarten.</summary>
        public UserDefinedFieldCollection UserProperties(Mandant man)
        {
            var fields = new UserDefinedFieldCollection();
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT * FROM " + (Erfassungsart == Erfassungsart.Einkauf ? "KHKEKBelegarten" : "KHKVKBelegarten") + " WHERE Kennzeichen = @kz";
                var p = cmd.CreateParameter();
                p.ParameterName = "kz";
                p.Value = (object)Kennzeichen ?? DBNull.Value;
                cmd.Parameters.Add(p);
                using (var r = cmd.ExecuteReader())
                    if (r.Read())
                        for (int i = 0; i < r.FieldCount; i++)
                            if (r.GetName(i).StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                                fields.Add(new UserDefinedField(r.GetName(i), r.GetName(i), 0, false, null, true, null) { Value = r.IsDBNull(i) ? null : r.GetValue(i) });
            }
            return fields;
        }
    }
}
