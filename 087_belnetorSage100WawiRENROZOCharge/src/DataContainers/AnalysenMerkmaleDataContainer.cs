/*
 * Copies an analysis characteristic item to and from a generic data container, one named field at
 * a time, and adds the item's user-defined fields under a view-alias prefix. Every public entry
 * point runs through one of two private workers: FillDto writes item to container, and
 * FillBoIntern writes container to item. Both workers first move the item's Bag client
 * information, then the encoded key and the version stamp, then the plain fields, then the user
 * fields, and call an empty children hook last. Any exception is logged with its stack trace and
 * rethrown.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Linq;
using UserDefinedField = belnetor.Shared.Data.UserDefinedField;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers
{
    public class AnalysenMerkmaleDataContainer : DataContainer
    {
        #region Konstanten/Statische Felder

        /// <summary>
        /// The key has one part, MerkmalID, which is why KeyField2 and KeyField3 are empty.
        /// </summary>
        internal const string KeyField1 = "MerkmalID";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";

        #endregion

        #region Konstruktor

        public AnalysenMerkmaleDataContainer()
            : base() { }

        public AnalysenMerkmaleDataContainer(DataContainer dc)
            : base(dc) { }

        #endregion

        #region ------------------------------------ Methoden ------------------------------------

        /// <summary>
        /// Builds a new container and fills it through the instance FillDataContainer, which goes
        /// on to FillDto.
        /// </summary>
        public static AnalysenMerkmaleDataContainer ToDataContainer(AnalysenMerkmaleItem item)
        {
            var result = new AnalysenMerkmaleDataContainer();
            result.FillDataContainer(item);

            return result;
        }
        public void FillDataContainer(AnalysenMerkmaleItem bo)
        {
            FillDto(this, bo);
        }
        public static void FillDataContainer(AnalysenMerkmaleDataContainer dto, AnalysenMerkmaleItem bo)
        {
            FillDto(dto, bo);
        }
        /// <summary>
        /// The new item is built with the Mandant, then gets the key, the version stamp and every
        /// field the container holds.
        /// </summary>
        public AnalysenMerkmaleItem FromDataContainer(Mandant man)
        {
            var result = new AnalysenMerkmaleItem(man);
            FillBoIntern(man, result, this);

            return result;
        }
        /// <summary>
        /// Fills an existing item in place; because FillBoIntern checks each field name, fields
        /// absent from the container leave the item's current values as they were.
        /// </summary>
        public static void FillBo(Mandant man, AnalysenMerkmaleItem bo, AnalysenMerkmaleDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }
        private static void FillDto(AnalysenMerkmaleDataContainer dto, AnalysenMerkmaleItem bo)
        {
            try
            {
                var bag = bo.Bag;
                // Client information from the item's Bag goes into the container before any field
                // data, and FillBoIntern reverses this first as well.
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // The key is a single encoded part holding MerkmalID, and FillBoIntern reads it
                // back from keys[0].
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.MerkmalID.ToString());
                // Timestamp bytes become a string and then Base64; a missing timestamp is sent as
                // eight zero bytes, so this method never leaves VersionStamp null.
                dto.VersionStamp = bo.Timestamp != null ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();
                dto.Fill("Mandant", bo.Mandant);
                dto.Fill(KeyField1, bo.MerkmalID);
                dto.Fill("Bezeichnung", bo.Bezeichnung);
                dto.Fill("MerkmalGruppe", bo.MerkmalGruppe);
                dto.Fill("Testmethode", bo.Testmethode);
                dto.Fill("Nks", bo.Nks);
                dto.Fill("Nullable", bo.Nullable);
                dto.Fill("Aktiv", bo.Aktiv);
                dto.Fill("MDE", bo.MDE);
                dto.Fill("MitBelegdruck", bo.MitBelegdruck);
                // Type is stored as its Int16 value so the container holds a plain number;
                // FillBoIntern turns it back into UserDefinedFieldTypEnum, and ComboBoxMode below
                // is handled the same way.
                dto.Fill("Type", (Int16?)bo.Type);
                dto.Fill("Size", bo.Size);
                dto.Fill("ComboBoxMode", (Int16?)bo.ComboBoxMode);
                dto.Fill("ComboBoxSource", bo.ComboBoxSource);
                dto.Fill("ComboBoxLimitToList", bo.ComboBoxLimitToList);
                dto.Fill("AnzeigeIndex", bo.AnzeigeIndex);
                dto.Fill("MitProbenPalette", bo.MitProbenPalette);
                dto.Fill("MitProbenQuelle", bo.MitProbenQuelle);

                // Each user field is named with the view alias, an underscore and the field name,
                // and FillBoIntern looks fields up under the same name.
                if (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem.SupportsUserFields)
                {
                    if (bo.UserDefinedFields.Any()) // dann werden die speziellen User Fields des Mandanten gefüllt
                    {
                        foreach (UserDefinedField udf in bo.UserDefinedFields)
                        {
                            var name = $"{Constants.TableFields.ViewAnalysenMerkmale.ViewNameAlias}_{udf.Field}";
                            // A null user value is still written as an explicit null, so the field
                            // name is present in the container.
                            if (Renlarex.Core.Tools.ConversionHelper.IsNullValue(udf.Value))
                            {
                                dto.Fill(name, null);
                                continue;
                            }

                            try
                            {
                                // Boolean, Date and Text values are converted to their .NET types,
                                // while Currency and every other type are passed on as stored.
                                switch (udf.Type)
                                {
                                    case UserDefinedFieldTypEnum.Boolean:
                                        dto.Fill(name, Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToBoolean(udf.Value));
                                        break;
                                    case UserDefinedFieldTypEnum.Date:
                                        dto.Fill(name, Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(udf.Value));
                                        break;
                                    case UserDefinedFieldTypEnum.Currency:
                                        dto.Fill(name, udf.Value);
                                        break;
                                    case UserDefinedFieldTypEnum.Text:
                                        dto.Fill(name, Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(udf.Value));
                                        break;
                                    default:
                                        dto.Fill(name, udf.Value);
                                        break;
                                }
                            }
                            catch { }
                        }
                    }
                }

                // The flag is written as the integer -1 for true and 0 for false, and FillBoIntern
                // reads it back as an int.
                dto.Fill("IstBewertungRelativ", bo.IstBewertungRelativ ? -1 : 0);
                FillDataContainerChildren(dto, bo);

            }
            catch (Exception exp)
            {
                // The bare throw rethrows the original exception with its stack trace, so callers
                // still see the failure after it is logged.
                Integration.Logging.TraceLog.LogError(exp.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + exp.StackTrace);
                throw;
            }
        }

        private static void FillBoIntern(Mandant man, AnalysenMerkmaleItem bo, AnalysenMerkmaleDataContainer dto)
        {
            try
            {
                var bag = bo.Bag;
                // Client information is copied back into the item's Bag before the keys are
                // applied.
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                #region FillKeys
                // If DecodeKeys returns null, MerkmalID keeps its value here; a MerkmalID field in
                // the container is applied a few lines later and overrides the decoded key.
                var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                if (keys != null)
                {
                    bo.MerkmalID = keys[0].ToInt32();
                }
                #endregion

                // If VersionStamp is null, the item's Timestamp is left unchanged.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
                if (dto.ContainsField(KeyField1)) bo.MerkmalID = Conversion.ToInt32(dto[KeyField1]);
                if (dto.ContainsField("Bezeichnung")) bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"]);
                // The nullable helpers keep a missing value as null rather than zero;
                // MerkmalGruppe, Nks, Size and AnzeigeIndex are read this way, and Aktiv and MDE
                // are read as nullable database booleans.
                if (dto.ContainsField("MerkmalGruppe")) bo.MerkmalGruppe = DataContainerTools.GetNullableInt32(dto, "MerkmalGruppe");
                if (dto.ContainsField("Testmethode")) bo.Testmethode = Conversion.ToString(dto["Testmethode"]);
                if (dto.ContainsField("Nks")) bo.Nks = DataContainerTools.GetNullableInt16(dto, "Nks");
                if (dto.ContainsField("Nullable")) bo.Nullable = Conversion.ToBoolean(dto["Nullable"]);
                if (dto.ContainsField("Aktiv")) { bo.Aktiv = DataContainerTools.GetNullableDbBoolean(dto, "Aktiv"); }
                if (dto.ContainsField("MDE")) { bo.MDE = DataContainerTools.GetNullableDbBoolean(dto, "MDE"); }
                if (dto.ContainsField("MitBelegdruck")) bo.MitBelegdruck = Conversion.ToBoolean(dto["MitBelegdruck"]);
                // The null-conditional leaves Type null when the container value is null, instead
                // of converting it to an enum value.
                if (dto.ContainsField("Type")) bo.Type = DataContainerTools.GetNullableInt16(dto, "Type")?.To<UserDefinedFieldTypEnum>();
                if (dto.ContainsField("Size")) bo.Size = DataContainerTools.GetNullableInt32(dto, "Size");
                if (dto.ContainsField("ComboBoxMode")) bo.ComboBoxMode = DataContainerTools.GetNullableInt16(dto, "ComboBoxMode")?.To<ChargenAnalysenEnum.AnalysenComboboxModes>();
                if (dto.ContainsField("ComboBoxSource")) bo.ComboBoxSource = Conversion.ToString(dto["ComboBoxSource"]);
                if (dto.ContainsField("ComboBoxLimitToList")) bo.ComboBoxLimitToList = Conversion.ToBoolean(dto["ComboBoxLimitToList"]);
                if (dto.ContainsField("AnzeigeIndex")) bo.AnzeigeIndex = DataContainerTools.GetNullableInt32(dto, "AnzeigeIndex");
                if (dto.ContainsField("MitProbenPalette")) bo.MitProbenPalette = Conversion.ToBoolean(dto["MitProbenPalette"]);
                if (dto.ContainsField("MitProbenQuelle")) bo.MitProbenQuelle = Conversion.ToBoolean(dto["MitProbenQuelle"]);

                if (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem.SupportsUserFields)
                {
                    // Only the item's own user fields are checked, so container entries with the
                    // prefix but no matching field are ignored, and fields missing from the
                    // container keep their value.
                    if (bo.UserDefinedFields.Any()) // dann werden die speziellen User Fields des Mandanten gefüllt
                    {
                        foreach (UserDefinedField udf in bo.UserDefinedFields)
                        {
                            var name = $"{Constants.TableFields.ViewAnalysenMerkmale.ViewNameAlias}_{udf.Field}";
                            if (dto.ContainsField(name))
                            {
                                // A null value or an empty string clears the user field to DBNull.
                                if (Renlarex.Core.Tools.ConversionHelper.IsNullValue(dto[name]) || string.IsNullOrEmpty(Conversion.ToString(dto[name])))
                                {
                                    udf.Value = System.DBNull.Value;
                                    continue;
                                }

                                try
                                {
                                    switch (udf.Type)
                                    {
                                        case UserDefinedFieldTypEnum.Boolean:
                                            // Booleans are stored as -1 and 0, the same encoding
                                            // FillDto uses for IstBewertungRelativ.
                                            udf.Value = Conversion.ToBoolean(dto[name]) ? -1 : 0;
                                            break;
                                        case UserDefinedFieldTypEnum.Date:
                                            // DateTime.MinValue counts as no date, so it is stored
                                            // as DBNull rather than as a real date.
                                            if (Conversion.ToDateTime(dto[name]) == DateTime.MinValue) udf.Value = System.DBNull.Value;
                                            else udf.Value = Conversion.ToNullableDateTime(dto[name]);
                                            break;
                                        case UserDefinedFieldTypEnum.Currency:
                                            udf.Value = Conversion.ToDecimal(dto[name]);
                                            break;
                                        case UserDefinedFieldTypEnum.Integer:
                                        case UserDefinedFieldTypEnum.Long:
                                            // Integer and Long user fields both go through
                                            // ToInt32, so a value outside the Int32 range throws.
                                            udf.Value = Conversion.ToInt32(dto[name]);
                                            break;
                                        case UserDefinedFieldTypEnum.Text:
                                            udf.Value = Conversion.ToString(dto[name]);
                                            break;
                                        default:
                                            udf.Value = Conversion.ToString(dto[name]);
                                            break;
                                    }
                                }
                                catch { throw; }
                            }
                        }
                    }
                }


                // The value is read as an int and converted with ToBoolean, which pairs with the
                // -1/0 integer that FillDto writes.
                if (dto.ContainsField("IstBewertungRelativ")) bo.IstBewertungRelativ = dto.GetValue<int>("IstBewertungRelativ").ToBoolean();

                FillFromDataContainerChildren(man, dto, bo);

            }
            catch (Exception exp)
            {
                Integration.Logging.TraceLog.LogError(exp.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + exp.StackTrace);
                throw;
            }
        }

        private static void FillDataContainerChildren(AnalysenMerkmaleDataContainer dto, AnalysenMerkmaleItem bo)
        {

        }

        private static void FillFromDataContainerChildren(Mandant man, AnalysenMerkmaleDataContainer dto, AnalysenMerkmaleItem bo)
        {

        }

        #endregion
    }
}
