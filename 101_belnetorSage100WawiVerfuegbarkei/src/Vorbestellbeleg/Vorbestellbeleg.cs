/*
 * Holds the header data and a name-keyed parameter bag for one pre-order document, and turns its
 * document id and target document type into a parameter reference string.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Vorbestellbeleg
{
    using belnetor.Shared.Data;
    using belnetor.Shared.FromSage;
    using System.Collections.Generic;

    public class Vorbestellbeleg
    {
        public short Mandant { get; set; }
        public int BelId { get; set; }
        public string Zielbelegart { get; set; }
        public string Bearbeiter { get; set; }

        [SqlIgnoreProperty]
        public string Fehlertext { get; set; }
        /// <summary>
        /// Adds the parameter, or replaces the value if the name already exists.
        /// </summary>
        public void SetParameter<T>(string name, T prm)
        {
            if (Parameters.ContainsKey(name)) Parameters[name] = prm;
            else Parameters.Add(name, prm);
        }

        /// <summary>
        /// Returns the type's default for unknown names or null values; otherwise casts, which
        /// throws if the stored value is not a T.
        /// </summary>
        public T GetParameter<T>(string name)
        {
            if (Parameters.ContainsKey(name) && Parameters[name] == null) return default;
            if (Parameters.ContainsKey(name)) return (T)Parameters[name];
            return default;
        }

        public string ToParameterReferenceString()
        {
            string res = "";
            res = res.SetParameter("BelID", BelId.ToString());
            res = res.SetParameter("Zielbelegart", Zielbelegart);
            return res;
        }

        /// <summary>
        /// Marked to be skipped in SQL mapping, like Fehlertext, so it is only held in memory.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; } = new Dictionary<string, object>();
    }
}
