/*
 * Holds one Charge row of an article with its user-defined fields, a colon-joined lookup key and a
 * release status that combines a status set from code with the USER_IstFreigegeben field. Clone
 * copies the row but gives the copy the result of UserDefinedFields.Clone().
 */
using System;
using System.Linq;
using belnetor.Shared.FromSage;
using Dapper;

//+: ChargeItem
namespace belnetor.Shared.Data
{
    //+: ChargeItem
    public class ChargeItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Example: ("A100", 2, "C7") gives "A100:2:C7"; CollectionKey uses the same format.
        /// </summary>
        public static string GetCollectionKey(string artikel, int auspraegngId, string charge)
        {
            return String.Format("{0}:{1}:{2}", artikel, auspraegngId, charge);
        }

        public override string UserDefinedFieldsClassName
        {
            get { return "Charge"; }

        }

        [SqlIgnoreProperty]
        public string CollectionKey { get { return GetCollectionKey(Artikel, AuspraegungId, Charge); } }

        public short Mandant { get; set; }
        public string Artikel { get; set; }
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }

        public string Langtext { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        FreigabeStatus _abaFreigabeStatus = FreigabeStatus.Error;
        /// <summary>
        /// The status starts as Error, and while the stored value is Error the getter returns it
        /// without reading user fields. Otherwise a missing USER_IstFreigegeben gives Freigegeben,
        /// a field with no value gives Unknown, and false gives Gesperrt. True gives Warned if
        /// Warned was stored, else Freigegeben.
        /// </summary>
        public FreigabeStatus abaFreigabeStatus
        {
            get
            {
                if (_abaFreigabeStatus == FreigabeStatus.Error) return _abaFreigabeStatus;
                if (!UserDefinedFields.Contains("USER_IstFreigegeben")) return FreigabeStatus.Freigegeben;
                if (!UserDefinedFields["USER_IstFreigegeben"].GetValue<bool>().HasValue) return FreigabeStatus.Unknown;
                if (!UserDefinedFields["USER_IstFreigegeben"].GetValue<bool>().Value) return FreigabeStatus.Gesperrt;
                if (UserDefinedFields["USER_IstFreigegeben"].GetValue<bool>().Value)
                {
                    if (_abaFreigabeStatus == FreigabeStatus.Warned) return FreigabeStatus.Warned;
                    return FreigabeStatus.Freigegeben;
                }
                return FreigabeStatus.Unknown;

            }
            set { _abaFreigabeStatus = value; }
        }


        public byte[] Timestamp { get; set; } // rowversion

        public ChargeItem Clone()
        {
            // MemberwiseClone shares reference members such as the Timestamp array; only
            // UserDefinedFields is replaced.
            var item = (ChargeItem)MemberwiseClone();
            item.UserDefinedFields = UserDefinedFields.Clone();
            return item;
        }
    }
}
