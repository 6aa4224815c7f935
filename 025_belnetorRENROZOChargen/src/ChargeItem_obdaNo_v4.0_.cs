/*
 * Extends the shared lot record with typed properties whose values live in the inherited
 * UserDefinedFields collection under "USER_" keys, not in fields of their own. Clone makes a full
 * copy that owns its own copy of the user fields. ShortClone builds a fresh lot from the key
 * fields: it resets every user field to its declared default and then carries over only the
 * release state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    public class ChargeItem : belnetor.Shared.Data.ChargeItem
    {
        /// <summary>
        /// Each getter reads the matching UserDefinedFields entry and each setter writes it, so
        /// these properties and the user-field collection always show the same value.
        /// </summary>
        [SqlIgnoreProperty]
        public DateTime? AuslieferterminHersteller { get => UserDefinedFields["USER_AuslieferterminHersteller"].GetValue<DateTime>(); set => UserDefinedFields["USER_AuslieferterminHersteller"].Value = value; }
        [SqlIgnoreProperty]
        public DateTime? AuslieferterminVerkaufsstelle { get => UserDefinedFields["USER_AuslieferterminVerkaufsstelle"].GetValue<DateTime>(); set => UserDefinedFields["USER_AuslieferterminVerkaufsstelle"].Value = value; }
        [SqlIgnoreProperty]
        public DateTime? AuslieferterminZentrallager { get => UserDefinedFields["USER_AuslieferterminZentrallager"].GetValue<DateTime>(); set => UserDefinedFields["USER_AuslieferterminZentrallager"].Value = value; }
        [SqlIgnoreProperty]
        public string ChargeExtern { get => UserDefinedFields["USER_ChargeExtern"].GetString(); set => UserDefinedFields["USER_ChargeExtern"].Value = value; }
        [SqlIgnoreProperty]
        public string ChargeExternBemerkung { get => UserDefinedFields["USER_ChargeExternBemerkung"].GetString(); set => UserDefinedFields["USER_ChargeExternBemerkung"].Value = value; }
        [SqlIgnoreProperty]
        public DateTime? ErstelltDatum
        {
            // Reading this property has a side effect. If the stored value is missing or not a
            // valid Sage date, it stores and returns the current time, so the first read fixes the
            // creation date.
            get
            {
                var erstellt = UserDefinedFields["USER_ErstelltDatum"].GetValue<DateTime>();
                // GetValueOrDefault turns a missing value into DateTime.MinValue, which then goes
                // through the same validity test.
                if (erstellt.GetValueOrDefault().IsSageValidDateTime())
                    return erstellt;
                erstellt = DateTime.Now;
                UserDefinedFields["USER_ErstelltDatum"].Value = erstellt;
                return erstellt;
            }
            set => UserDefinedFields["USER_ErstelltDatum"].Value = value;
        }
        [SqlIgnoreProperty]
        public int? FaBelId { get => UserDefinedFields["USER_FaBelID"].GetValue<int>(); set => UserDefinedFields["USER_FaBelID"].Value = value; }
        [SqlIgnoreProperty]
        public DateTime? Freigabedatum { get => UserDefinedFields["USER_Freigabedatum"].GetValue<DateTime>(); set => UserDefinedFields["USER_Freigabedatum"].Value = value; }
        [SqlIgnoreProperty]
        public string FreigegebenVon { get => UserDefinedFields["USER_FreigegebenVon"].GetString(); set => UserDefinedFields["USER_FreigegebenVon"].Value = value; }
        [SqlIgnoreProperty]
        public bool? IstFreigegeben { get => UserDefinedFields["USER_IstFreigegeben"].GetValue<bool>(); set => UserDefinedFields["USER_IstFreigegeben"].Value = value; }
        [SqlIgnoreProperty]
        public bool? IstInaktiv { get => UserDefinedFields["USER_IstInaktiv"].GetValue<bool>(); set => UserDefinedFields["USER_IstInaktiv"].Value = value; }
        [SqlIgnoreProperty]
        public string MaschinenNr { get => UserDefinedFields["USER_MaschinenNr"].GetString(); set => UserDefinedFields["USER_MaschinenNr"].Value = value; }
        [SqlIgnoreProperty]
        public string Probenpalette { get => UserDefinedFields["USER_Probenpalette"].GetString(); set => UserDefinedFields["USER_Probenpalette"].Value = value; }
        [SqlIgnoreProperty]
        public int? SchichtID { get => UserDefinedFields["USER_SchichtID"].GetValue<int>(); set => UserDefinedFields["USER_SchichtID"].Value = value; }
        [SqlIgnoreProperty]
        public int? Schichtnummer { get => UserDefinedFields["USER_Schichtnummer"].GetValue<int>(); set => UserDefinedFields["USER_Schichtnummer"].Value = value; }
        [SqlIgnoreProperty]
        public short? Sperrgrund { get => UserDefinedFields["USER_Sperrgrund"].GetValue<short>(); set => UserDefinedFields["USER_Sperrgrund"].Value = value; }
        [SqlIgnoreProperty]
        public string Kostenstelle { get => UserDefinedFields["USER_Kostenstelle"].GetString(); set => UserDefinedFields["USER_Kostenstelle"].Value = value; }
        [SqlIgnoreProperty]
        public string Kostentraeger { get => UserDefinedFields["USER_Kostentraeger"].GetString(); set => UserDefinedFields["USER_Kostentraeger"].Value = value; }

        public ChargeItem Clone()
        {
            // MemberwiseClone copies every member but shares any referenced objects with the
            // original.
            var clone = (ChargeItem)this.MemberwiseClone();
            // Replacing the shared collection with its own clone lets user fields be changed on
            // the copy without touching the original.
            clone.UserDefinedFields = UserDefinedFields.Clone();
            return clone;
        }

        public ChargeItem ShortClone()
        {
            // Only identity, expiry date and long text are copied. The cloned user fields are
            // overwritten with defaults below.
            var clone = new ChargeItem()
            {
                Mandant = this.Mandant,
                Artikel = Artikel,
                AuspraegungId = this.AuspraegungId,
                Charge = this.Charge,
                Verfallsdatum = this.Verfallsdatum,
                Langtext = this.Langtext,
                UserDefinedFields = this.UserDefinedFields.Clone()
            };

            clone.UserDefinedFields.ToList().ForEach(f =>
            {
                // Every field starts at null, so a field with no default, or a default that does
                // not parse, stays null.
                f.Value = null;
                if (!string.IsNullOrEmpty(f.DefaultValue))
                {
                    switch (f.Type)
                    {
                        case UserDefinedFieldTypEnum.Bool:
                            // A bool default may be text or a number. "true" gives true, "-1"
                            // gives true and "0" gives false.
                            if (bool.TryParse(f.DefaultValue, out bool outBool))
                                f.Value = outBool;
                            else
                                if (Int16.TryParse(f.DefaultValue, out Int16 shortBool))
                                f.Value = shortBool != 0;
                            break;
                        case UserDefinedFieldTypEnum.DateTime:
                            if (DateTime.TryParse(f.DefaultValue, out DateTime dt))
                                f.Value = dt;
                            break;
                        case UserDefinedFieldTypEnum.Money:
                            if (Decimal.TryParse(f.DefaultValue, out Decimal m))
                                f.Value = m;
                            break;
                        case UserDefinedFieldTypEnum.Short:
                            if (Int16.TryParse(f.DefaultValue, out Int16 i))
                                f.Value = i;
                            break;
                        case UserDefinedFieldTypEnum.Int:
                            if (Int32.TryParse(f.DefaultValue, out Int32 i32))
                                f.Value = i32;
                            break;
                        default:
                            // Any other type, such as a string field, takes the default text
                            // unchanged.
                            f.Value = f.DefaultValue;
                            break;
                    }
                }
            });
            // These assignments must come after the reset loop; otherwise the defaults would
            // overwrite the carried-over release state.
            clone.IstFreigegeben = IstFreigegeben;
            clone.abaFreigabeStatus = abaFreigabeStatus;
            clone.Sperrgrund = Sperrgrund;
            // The releasing user and release date are copied only when the lot is released.
            // Otherwise they keep their default values.
            if (IstFreigegeben.GetValueOrDefault())
            {
                clone.FreigegebenVon = FreigegebenVon;
                clone.Freigabedatum = Freigabedatum;
            }
            return clone;
        }
    }
}
