/*
 * Extends the shared serial-number item with typed properties that each read and write one USER_
 * entry of its UserDefinedFields collection, so these values live in that collection rather than
 * in fields of their own. Clone gives a full copy with its own field collection. ShortClone gives
 * a fresh item that keeps the key columns and release state but resets every other user-defined
 * field to its parsed default. ErstelltDatum fills itself with the current time on its first read
 * when no valid date is stored.
 */
using System;
using System.Linq;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public class SeriennummerItem: Shared.Data.SeriennummerItem
    {

        /// <summary>
        /// Every property below is a thin wrapper over one UserDefinedFields entry;
        /// GetValue&lt;T&gt; yields a nullable T, so callers must handle null.
        /// </summary>
        [SqlIgnoreProperty]
        public string SerienNrExtern { 
            get { return UserDefinedFields["USER_SerienNrExtern"].GetString(); }
            set { UserDefinedFields["USER_SerienNrExtern"].Value = value;}
        }
        [SqlIgnoreProperty]
        public string SerienNrExternBemerkung { 
            get { return UserDefinedFields["USER_SerienNrExternBemerkung"].GetString(); }
            set { UserDefinedFields["USER_SerienNrExternBemerkung"].Value = value;}
        }
        [SqlIgnoreProperty]
        public DateTime? ErstelltDatum { 
            get { 
                    // If the stored value fails IsSageValidDateTime, with null read as DateTime's
                    // default, DateTime.Now is stored and returned, so the first read changes the
                    // item and later reads return that same time.
                    var value = UserDefinedFields["USER_ErstelltDatum"].GetValue<DateTime>();
                    if(value.GetValueOrDefault().IsSageValidDateTime())
                        return value;
                    value = DateTime.Now;
                    UserDefinedFields["USER_ErstelltDatum"].Value=value;
                    return value;
                }
            set { UserDefinedFields["USER_ErstelltDatum"].Value = value;}
        }
        [SqlIgnoreProperty]
        public int? FaBelId { 
            get { return UserDefinedFields["USER_FaBelID"].GetValue<int>();}
            set { UserDefinedFields["USER_FaBelID"].Value = value;}
        }
        [SqlIgnoreProperty]
        public DateTime? Freigabedatum { 
            get { return UserDefinedFields["USER_Freigabedatum"].GetValue<DateTime>(); }
            set { UserDefinedFields["USER_Freigabedatum"].Value = value; }
        }
        [SqlIgnoreProperty]
        public string FreigegebenVon { 
            get { return UserDefinedFields["USER_FreigegebenVon"].GetString();}
            set { UserDefinedFields["USER_FreigegebenVon"].Value = value;}
        }
        [SqlIgnoreProperty]
        public bool? IstFreigegeben { 
            get { return UserDefinedFields["USER_IstFreigegeben"].GetValue<bool>(); }
            set { UserDefinedFields["USER_IstFreigegeben"].Value = value; }
        }

        [SqlIgnoreProperty]
        public bool? IstInaktiv { 
            get { return UserDefinedFields["USER_IstInaktiv"].GetValue<bool>(); }
            set { UserDefinedFields["USER_IstInaktiv"].Value = value; }
        }
        [SqlIgnoreProperty]
        public string MaschinenNr { 
            get { return UserDefinedFields["USER_MaschinenNr"].GetString(); }
            set { UserDefinedFields["USER_MaschinenNr"].Value = value; }
        }
        [SqlIgnoreProperty]
        public string Probenpalette { 
            get { return UserDefinedFields["USER_Probenpalette"].GetString();}
            set { UserDefinedFields["USER_Probenpalette"].Value = value;}
        }
        [SqlIgnoreProperty]
        public int? SchichtID { 
            get { return UserDefinedFields["USER_SchichtID"].GetValue<int>();}
            set { UserDefinedFields["USER_SchichtID"].Value = value;}
        }
        [SqlIgnoreProperty]
        public int? Schichtnummer { 
            get { return UserDefinedFields["USER_Schichtnummer"].GetValue<int>();}
            set { UserDefinedFields["USER_Schichtnummer"].Value = value;}
        }
        [SqlIgnoreProperty]
        public short? Sperrgrund { 
            get { return UserDefinedFields["USER_Sperrgrund"].GetValue<short>();}
            set { UserDefinedFields["USER_Sperrgrund"].Value = value;}
        }
        [SqlIgnoreProperty]
        public string Kostenstelle { 
            get { return UserDefinedFields["USER_Kostenstelle"].GetString();}
            set { UserDefinedFields["USER_Kostenstelle"].Value = value;}
        }
        [SqlIgnoreProperty]
        public string Kostentraeger { 
            get { return UserDefinedFields["USER_Kostentraeger"].GetString();}
            set { UserDefinedFields["USER_Kostentraeger"].Value = value;}
        }

        /// <summary>
        /// new hides the base Clone, so a call made through a Shared.Data.SeriennummerItem
        /// reference runs the base version. MemberwiseClone is shallow, so the field collection is
        /// replaced by its own Clone; without that, both items would share one collection and edits
        /// to one would show in the other.
        /// </summary>
        public new SeriennummerItem  Clone()
        {
            var newItem = (SeriennummerItem)base.MemberwiseClone();

            newItem.UserDefinedFields = UserDefinedFields.Clone();
            return newItem;
        }

        public SeriennummerItem ShortClone()
        {
            // Copies only the key columns plus Verfallsdatum, Charge and Langtext; all other base
            // properties keep their defaults.
            var seriennummer = new SeriennummerItem ()
            {
                Mandant = this.Mandant,
                Artikelnummer = this.Artikelnummer,
                AuspraegungId = this.AuspraegungId,
                Seriennummer = this.Seriennummer ,
                Verfallsdatum = this.Verfallsdatum,
                Charge= this.Charge,
                Langtext = this.Langtext
            };
            seriennummer.UserDefinedFields = this.UserDefinedFields.Clone();

            // newSeriennummer is the same object as seriennummer, so the loop resets the copy's
            // cloned fields and leaves this item's fields untouched.
            var newSeriennummer = seriennummer;
            (newSeriennummer.UserDefinedFields).ToList().ForEach(f =>
            {
                // Each field is cleared first and stays null when it has no default or when its
                // default does not parse for its type.
                f.Value = null;
                if (!string.IsNullOrEmpty(f.DefaultValue))
                {
                    switch (f.Type)
                    {
                        case UserDefinedFieldTypEnum.Boolean:
                            // Boolean defaults accept "True"/"False" or a short number, where any
                            // non-zero value means true; "-1" gives true and "0" gives false.
                            if (bool.TryParse(f.DefaultValue, out var boolValue))
                            {
                                f.Value = boolValue;
                            }
                            else if (short.TryParse(f.DefaultValue, out var shortValue))
                            {
                                f.Value = shortValue != 0;
                            }
                            break;
                        // Date, decimal, short and int defaults are parsed with the current
                        // culture's rules.
                        case UserDefinedFieldTypEnum.DateTime:
                            if (DateTime.TryParse(f.DefaultValue, out var dateTimeValue))
                            {
                                f.Value = dateTimeValue;
                            }
                            break;
                        case UserDefinedFieldTypEnum.Decimal:
                            if (decimal.TryParse(f.DefaultValue, out var decimalValue))
                            {
                                f.Value = decimalValue;
                            }
                            break;
                        case UserDefinedFieldTypEnum.Short:
                            if (short.TryParse(f.DefaultValue, out var shortValue1))
                            {
                                f.Value = shortValue1;
                            }
                            break;
                        case UserDefinedFieldTypEnum.Int:
                            if (int.TryParse(f.DefaultValue, out var intValue))
                            {
                                f.Value = intValue;
                            }
                            break;
                        default:
                            // Other field types take the default string unchanged.
                            f.Value = f.DefaultValue;
                            break;
                    }
                }
            });
            
            // After the reset, the release state and Sperrgrund are copied back from this item,
            // overriding their defaults.
            newSeriennummer.IstFreigegeben = this.IstFreigegeben;
            newSeriennummer.abaFreigabeStatus = this.abaFreigabeStatus;
            newSeriennummer.Sperrgrund = this.Sperrgrund;
            // Approver and release date are copied only when this item is released; otherwise they
            // keep their reset defaults.
            if (this.IstFreigegeben.GetValueOrDefault())
            {
                newSeriennummer.FreigegebenVon = this.FreigegebenVon;
                newSeriennummer.Freigabedatum = this.Freigabedatum;
            }
            return newSeriennummer;
        }
    }
}
