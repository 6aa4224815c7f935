/*
 * Converts a charge analysis business object (ChargeAnalysenItem) to and from a field-based data
 * container and back again. FillDto copies the key, version stamp, plain fields, user-defined
 * fields, some flattened properties of the linked characteristic, and a child set holding that
 * characteristic as its own container. FillBoIntern does the reverse, but it only applies fields
 * the container actually holds, so a partial container updates only those fields. Both directions
 * log any exception and then rethrow it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Base;
using belnetor.Sage100.RealTimeData.Helper;
using DataContainerHelper = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.BLBase;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using static belnetor.RENROZO.Chargen.ChargenAnalysenEnum;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
	/// <summary>
	/// DataContainerklasse für das Item ChargeAnalysenDataContainer.
	/// </summary>
	public class ChargeAnalysenDataContainer : DataContainer
	{
		/// <summary>
		/// Only this key field is used by the shown code, so the encoded key has exactly one
		/// component.
		/// </summary>
		internal const string KeyField1 = "AnalysenID";
		internal const string KeyField2 = "";
		internal const string KeyField3 = "";

		/// <summary>
		/// Initialisiert eine Instanz des ChargeAnalysenDataContainer-Objekts.
		/// </summary>
		public ChargeAnalysenDataContainer()
		{
			// The child set is created up front so that FillDataContainerChildren can clear it and
			// add to it without a null check.
			Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
		}

		public ChargeAnalysenDataContainer(DataContainer dc)
			: base((IDataContainerElement)dc)
		{
			// The base copy may already carry an Analysenmerkmal child, and this keeps it instead
			// of replacing it with an empty set.
			if (Analysenmerkmal == null) Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
		}

		public DataContainerSet<AnalysenMerkmaleDataContainer> Analysenmerkmal
		{
			get
			{
				// The characteristic is stored as a child set under the name "Analysenmerkmal",
				// and the mapping code puts at most one element in it.
				return GetChild<DataContainerSet<AnalysenMerkmaleDataContainer>>("Analysenmerkmal");
			}
			set
			{
				SetChild<DataContainerSet<AnalysenMerkmaleDataContainer>>(value, "Analysenmerkmal");
			}
		}

		public static ChargeAnalysenDataContainer ToDataContainer(ChargeAnalysenItem item)
		{
			var container = new ChargeAnalysenDataContainer();
			container.FillDataContainer(item);
			return container;
		}

		public void FillDataContainer(ChargeAnalysenItem bo)
		{
			FillDto(this, bo);
		}

		public static void FillDataContainer(ChargeAnalysenDataContainer dto, ChargeAnalysenItem bo)
		{
			FillDto(dto, bo);
		}

		public ChargeAnalysenItem FromDataContainer(Mandant man)
		{
			var bo = new ChargeAnalysenItem(man);
			FillBoIntern(man, bo, this);
			return bo;
		}

		public static void FillBo(Mandant man, ChargeAnalysenItem bo, ChargeAnalysenDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}


		// BO -> DTO

		private static void FillDto(ChargeAnalysenDataContainer dto, ChargeAnalysenItem bo)
		{
			try
			{
				var p = bo.Bag;
				DataContainerHelper.ClientInfosToContainer(ref p, dto);

				// The key holds AnalysenID as text. For example, ID 42 is encoded from ["42"], and
				// FillBoIntern decodes it and reads key[0] back as 42.
				dto.KeyValue = DataContainerHelper.EncodeKeys(new string[] { bo.AnalysenID.ToString() });
				// The byte timestamp becomes a string and is then Base64-encoded. A missing
				// timestamp is replaced by a new 8-byte array, so VersionStamp is never null here.
				dto.VersionStamp = bo.Timestamp != null ? StringExtensions.Base64Encode(ConverterTools.ByteArrayToString(bo.Timestamp)) : StringExtensions.Base64Encode(ConverterTools.ByteArrayToString(new byte[8]));


				dto.Fill(KeyField1, bo.AnalysenID);
				dto.Fill("MerkmalID", bo.MerkmalID);
				dto.Fill("Bezeichnung", bo.Bezeichnung);
				dto.Fill("MerkmalGruppe", bo.MerkmalGruppe);
				dto.Fill("AnalysenReferenzBezeichnung", bo.AnalysenReferenzBezeichnung);
				dto.Fill("Sollwert", bo.Sollwert);
				dto.Fill("Istwert", bo.Istwert);
				dto.Fill("IstwertOperator", bo.IstwertOperator);
				dto.Fill("ToleranzAbsolutMin", bo.ToleranzAbsolutMin);
				dto.Fill("ToleranzAbsolutMax", bo.ToleranzAbsolutMax);
				dto.Fill("Bewertung", bo.Bewertung);
				dto.Fill("Bemerkungen", bo.Bemerkungen);
				dto.Fill("Datum", Conversion.ToNullableDateTime(bo.Datum));

				if (ChargeAnalyseItem.SupportsUserFields)
				{
					if (bo.UserDefinedFields.Any())
					{
						foreach (var ufc in bo.UserDefinedFields)
						{
							var ufn = "abaAnalysenMerkmale_" + ufc.Field;
							// A null user field value is written as an explicit null, so the field
							// still appears in the container.
							if (Renlarex.Core.Tools.ConversionHelper.IsNullValue(ufc.Value)) { dto.Fill(ufn, null); continue; }
							try
							{
								switch (ufc.Type)
								{
									case belnetor.Shared.Data.UserDefinedFieldTypEnum.Ja_Nein: { dto.Fill(ufn, Conversion.ToBoolean(ufc.Value)); break; }
									case belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum: { dto.Fill(ufn, Conversion.ToNullableDateTime(ufc.Value)); break; }
									case belnetor.Shared.Data.UserDefinedFieldTypEnum.Betrag: { dto.Fill(ufn, ufc.Value); break; }
									case belnetor.Shared.Data.UserDefinedFieldTypEnum.Text: { dto.Fill(ufn, Conversion.ToString(ufc.Value)); break; }
									// This direction has no cases for the integer types, so those
									// values pass through unconverted. If any conversion throws,
									// the empty catch skips that field and the loop goes on.
									default: { dto.Fill(ufn, ufc.Value); break; }
								}
							}
							catch { }
						}
					}
				}


				// The business object uses the marker "EMPTY", matched case-insensitively, for a
				// missing reference, and the container exposes it as null. FillBoIntern turns null
				// or empty back into "EMPTY".
				if (string.Equals(bo.AnalysenReferenz, "EMPTY", StringComparison.InvariantCultureIgnoreCase)) dto.Fill("AnalysenReferenz", null);
				else dto.Fill("AnalysenReferenz", bo.AnalysenReferenz);
				// The nullable flag is written as the string "-1" for true, "0" for false, or null
				// when unset.
				dto.Fill("IstAusserToleranz", bo.IstAusserToleranz == null ? null : Renlarex.Core.Tools.ConversionHelper.ToBoolean(bo.IstAusserToleranz.GetValueOrDefault()) ? "-1" : "0");
				// The Merkmal* fields are flattened copies of the linked characteristic for
				// reading only. FillBoIntern never reads them back and rebuilds the characteristic
				// from the child set instead.
				if (bo.AnalysenMerkmal == null)
				{
					dto.Fill("MerkmalType", null);
					dto.Fill("MerkmalNks", null);
					dto.Fill("MerkmalNullable", null);
					dto.Fill("MerkmalComboboxMode", null);
					dto.Fill("MerkmalComboboxSource", null);
				}
				else
				{
					// Type and ComboBoxMode are cast to short? so the container holds a number
					// rather than an enum value.
					dto.Fill("MerkmalType", bo.AnalysenMerkmal.Type == null ? null : (short?)bo.AnalysenMerkmal.Type);
					dto.Fill("MerkmalNks", bo.AnalysenMerkmal.Nks);
					dto.Fill("MerkmalNullable", bo.AnalysenMerkmal.Nullable);
					dto.Fill("MerkmalComboboxMode", bo.AnalysenMerkmal.ComboBoxMode == null ? null : (short?)bo.AnalysenMerkmal.ComboBoxMode);
					dto.Fill("MerkmalComboboxSource", bo.AnalysenMerkmal.ComboBoxSource);
				}

				// Children are filled last, after all scalar fields are set.
				FillDataContainerChildren(dto, bo);

			}
			catch (Exception ex)
			{
				TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}

		}

		// DTO -> BO

		private static void FillBoIntern(Mandant man, ChargeAnalysenItem bo, ChargeAnalysenDataContainer dto)
		{
			try
			{
				var p = bo.Bag;
				DataContainerHelper.ContainerToClientInfos(ref p, dto);

				// When the container has a key, its first component sets AnalysenID. An explicit
				// AnalysenID field, if present, overrides it a few lines below.
				var key = DataContainerHelper.DecodeKeys(dto.KeyValue);
				if (key != null)
				{
					bo.AnalysenID = Renlarex.Core.Tools.ConversionHelper.ToInt32(key[0]);
				}

				// This reverses the encoding from FillDto. With no stamp, the business object's
				// Timestamp stays as it was.
				if (dto.VersionStamp != null)
					bo.Timestamp = ConverterTools.StringToByteArray(StringExtensions.Base64Decode(dto.VersionStamp));

				// Each field is assigned only when the container holds it, so absent fields keep
				// the business object's current values.
				if (dto.ContainsField(KeyField1)) bo.AnalysenID = Conversion.ToInt32(dto[KeyField1]);
				if (dto.ContainsField("MerkmalID")) bo.MerkmalID = Conversion.ToInt32(dto["MerkmalID"]);
				if (dto.ContainsField("Bezeichnung")) bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"]);
				if (dto.ContainsField("MerkmalGruppe")) bo.MerkmalGruppe = belnetor.Sage100.RealTimeData.Helper.DataContainerTools.GetNullableInt32(dto, "MerkmalGruppe");
				if (dto.ContainsField("AnalysenReferenzBezeichnung")) bo.AnalysenReferenzBezeichnung = Conversion.ToString(dto["AnalysenReferenzBezeichnung"]);
				if (dto.ContainsField("Sollwert")) bo.Sollwert = Conversion.ToString(dto["Sollwert"]);
				if (dto.ContainsField("Istwert")) bo.Istwert = Conversion.ToString(dto["Istwert"]);
				if (dto.ContainsField("IstwertOperator")) bo.IstwertOperator = Conversion.ToString(dto["IstwertOperator"]);
				if (dto.ContainsField("ToleranzAbsolutMin")) bo.ToleranzAbsolutMin = Conversion.ToString(dto["ToleranzAbsolutMin"]);
				if (dto.ContainsField("ToleranzAbsolutMax")) bo.ToleranzAbsolutMax = Conversion.ToString(dto["ToleranzAbsolutMax"]);
				if (dto.ContainsField("Bemerkungen")) bo.Bemerkungen = Conversion.ToString(dto["Bemerkungen"]);
				if (dto.ContainsField("Bewertung")) bo.Bewertung = belnetor.Sage100.RealTimeData.Helper.DataContainerTools.GetNullableDecimal(dto, "Bewertung");
				if (dto.ContainsField("Datum")) bo.Datum = Conversion.ToNullableDateTime(dto["Datum"]);

				if (ChargeAnalyseItem.SupportsUserFields)
				{
					// Only user fields already defined on the business object are read. Any other
					// prefixed fields in the container are ignored.
					if (bo.UserDefinedFields.Any())
					{
						foreach (var ufc in bo.UserDefinedFields)
						{
							var ufn = "abaAnalysenMerkmale_" + ufc.Field;
							if (dto.ContainsField(ufn))
							{
								// A null or empty-string value clears the user field to
								// DBNull.Value whatever its type.
								if (Renlarex.Core.Tools.ConversionHelper.IsNullValue(dto[ufn]) || string.IsNullOrEmpty(Conversion.ToString(dto[ufn])))
								{
									ufc.Value = DBNull.Value;
									continue;
								}
								try
								{
									switch (ufc.Type)
									{
										// Booleans are stored as -1 for true and 0 for false,
										// which matches the "-1"/"0" convention used for
										// IstAusserToleranz.
										case belnetor.Shared.Data.UserDefinedFieldTypEnum.Ja_Nein: { ufc.Value = Conversion.ToBoolean(dto[ufn]) ? -1 : 0; break; }
										// A value that converts to DateTime.MinValue is treated as
										// no date and stored as DBNull.
										case belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum: { if (Conversion.ToDateTime(dto[ufn]) == DateTime.MinValue) ufc.Value = DBNull.Value; else ufc.Value = Conversion.ToNullableDateTime(dto[ufn]); break; }
										case belnetor.Shared.Data.UserDefinedFieldTypEnum.Betrag: { ufc.Value = Conversion.ToDecimal(dto[ufn]); break; }
										case belnetor.Shared.Data.UserDefinedFieldTypEnum.Ganzzahl_klein:
										// Both the small and long integer types are converted to
										// Int32.
										case belnetor.Shared.Data.UserDefinedFieldTypEnum.Ganzzahl_lang: { ufc.Value = Conversion.ToInt32(dto[ufn]); break; }
										case belnetor.Shared.Data.UserDefinedFieldTypEnum.Text: { ufc.Value = Conversion.ToString(dto[ufn]); break; }
										default: { ufc.Value = Conversion.ToString(dto[ufn]); break; }
									}
								}
								catch { throw; }
							}
						}
					}
				}


				if (dto.ContainsField("AnalysenReferenz")) if (string.IsNullOrEmpty(Conversion.ToString(dto["AnalysenReferenz"]))) bo.AnalysenReferenz = "EMPTY"; else bo.AnalysenReferenz = Conversion.ToString(dto["AnalysenReferenz"]);
				if (dto.ContainsField("IstAusserToleranz"))
				{
					// An empty or null value clears the flag to null. Otherwise ToDBBoolean
					// converts it to the business object's stored form.
					if (string.IsNullOrEmpty(Conversion.ToString(dto["IstAusserToleranz"]))) bo.IstAusserToleranz = null;
					else bo.IstAusserToleranz = Renlarex.Core.Tools.ConversionHelper.ToDBBoolean(dto["IstAusserToleranz"]);
				}

				FillFromDataContainerChildren(man, dto, bo);
			}
			catch (Exception ex)
			{
				TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}

		}

		private static void FillDataContainerChildren(ChargeAnalysenDataContainer dto, ChargeAnalysenItem bo)
		{
			var child = dto.Analysenmerkmal;
			// The set is cleared before the single characteristic is added, so repeated fills
			// never pile up duplicate entries.
			child.Clear();
			if (bo.AnalysenMerkmal != null) child.Add(AnalysenMerkmaleDataContainer.ToDataContainer(bo.AnalysenMerkmal));
			// The filled set is written back through SetChild so the container registers it as the
			// current child.
			dto.SetChild<DataContainerSet<AnalysenMerkmaleDataContainer>>(child, "Analysenmerkmal");
		}

		private static void FillFromDataContainerChildren(Mandant man, ChargeAnalysenDataContainer dto, ChargeAnalysenItem bo)
		{
			// If the set is empty, bo.AnalysenMerkmal keeps its current value. If the set holds
			// several entries, each is converted and the last one wins.
			if (dto.Analysenmerkmal != null)
			{
				foreach (var ac in dto.Analysenmerkmal)
				{
					var c = ac.FromDataContainer(man);
					bo.AnalysenMerkmal = c;
				}
			}
		}

	}
}
