/*
 * Maps an analysis characteristic item to and from a field container addressed by string keys, in
 * both directions. FillDataContainer writes the item's values, its user-defined fields and the
 * combo-box variants of its values, then stores its one characteristic definition as a nested
 * child set. FillFromDataContainer reads these back in much the same order, but restores the child
 * before the combo-box step, because that step depends on the characteristic's type and mode. Both
 * fill methods log any exception and rethrow it. The key names and the value encodings in the two
 * directions must be changed together.
 */
using System;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

using belnetor.RENROZO.ChargenAnalysen.Entities;
using WawiEntities = belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.RENROZO.Chargen;

using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Shared.Data;
using UserDefinedField = belnetor.Shared.Data.UserDefinedField;
using TS = Renlarex.Core.Tools.StringExtensions;
using TData = Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers
{		
	/// <summary>
	/// Abstract base for containers that carry a characteristic item. The single characteristic
	/// definition travels as the child set named "Analysenmerkmal".
	/// </summary>
	public abstract class AnalysenMerkmaleBaseDataContainer : DataContainer
	{
		// the characteristic's fields that the FA and resource position containers fill by name
		public object MerkmalType => this[nameof(MerkmalType)];
		public object MerkmalBezeichnung => this[nameof(MerkmalBezeichnung)];
		public object MerkmalGruppe => this[nameof(MerkmalGruppe)];
		public object MerkmalNks => this[nameof(MerkmalNks)];
		public object MerkmalNullable => this[nameof(MerkmalNullable)];
		public object MerkmalComboboxMode => this[nameof(MerkmalComboboxMode)];
		public object MerkmalComboboxSource => this[nameof(MerkmalComboboxSource)];
		public object MerkmalMitProbenPalette => this[nameof(MerkmalMitProbenPalette)];
		public object MerkmalMitProbenQuelle => this[nameof(MerkmalMitProbenQuelle)];

		/// <summary>
		/// Only this constructor creates an empty child set. The copy constructor leaves the child
		/// to whatever the base class takes over from the given container.
		/// </summary>
		protected AnalysenMerkmaleBaseDataContainer()
		{
			Analysenmerkmal = new DataContainerSet<AnalysenMerkmaleDataContainer>();
		}

		protected AnalysenMerkmaleBaseDataContainer(DataContainer dc)
		: base(dc)
		{
		}

		/// <summary>
		/// Wraps the child under the key "Analysenmerkmal". FillDataContainerChildren and
		/// FillFromDataContainerChildren use the same key string.
		/// </summary>
		public DataContainerSet<AnalysenMerkmaleDataContainer> Analysenmerkmal
		{
			get { return GetChild<DataContainerSet<AnalysenMerkmaleDataContainer>>("Analysenmerkmal"); }
			set { SetChild(value, "Analysenmerkmal"); }
		}

		// ------------------------------------------------------------------------------------------
		// Fill DataContainer 
		// ------------------------------------------------------------------------------------------
		public void FillDataContainer(Mandant man, AnalysenMerkmaleBaseItem bo)
		{
			// Any exception is written to the trace log and rethrown with "throw;", so callers
			// still see the original stack.
			try
			{
				// Optimistic Locking
				if (bo.Timestamp != null)
					VersionStamp = TS.Base64Encode(ConverterTools.ByteArrayToString(bo.Timestamp));

				// für Item
				Fill("Mandant", bo.Mandant);
				// Plain keys are written first. Several of them are overwritten or joined by
				// derived keys in the steps below.
				Fill("MerkmalID", bo.MerkmalID);
				Fill("Bezeichnung", bo.Bezeichnung);
				Fill("Testmethode", bo.Testmethode);
				Fill("IstwertOperator", bo.IstwertOperator);
				Fill("IstwertNum", bo.IstwertNum);
				Fill("SollwertNum", bo.SollwertNum);
				Fill("ToleranzAbsolutMinNum", bo.ToleranzAbsolutMinNum);
				Fill("ToleranzAbsolutMaxNum", bo.ToleranzAbsolutMaxNum);

				// These four Bool keys first receive the raw numeric values. The block after the
				// user fields writes them again, as null or as a database boolean, so that later
				// value is what remains.
				Fill("IstwertNumBool", bo.IstwertNum);
				Fill("SollwertNumBool", bo.SollwertNum);
				Fill("ToleranzAbsolutMinNumBool", bo.ToleranzAbsolutMinNum);
				Fill("ToleranzAbsolutMaxNumBool", bo.ToleranzAbsolutMaxNum);
				Fill("IstwertText", bo.IstwertText);
				Fill("SollwertText", bo.SollwertText);
				Fill("ToleranzAbsolutMinText", bo.ToleranzAbsolutMinText);
				Fill("ToleranzAbsolutMaxText", bo.ToleranzAbsolutMaxText);
				Fill("IstwertDate", bo.IstwertDate);
				Fill("SollwertDate", bo.SollwertDate);
				Fill("ToleranzAbsolutMinDate", bo.ToleranzAbsolutMinDate);
				Fill("ToleranzAbsolutMaxDate", bo.ToleranzAbsolutMaxDate);
				
				// These are the free string forms of the values, kept apart from the typed Num,
				// Text and Date keys.
				Fill("Istwert", bo.Istwert);
				Fill("Sollwert", bo.Sollwert);
				Fill("ToleranzAbsolutMin", bo.ToleranzAbsolutMin);
				Fill("ToleranzAbsolutMax", bo.ToleranzAbsolutMax);

				// UserdefinedFields
				if (AnalysenMerkmaleBaseItem.SupportsUserFields && !string.IsNullOrWhiteSpace(bo.UserFieldClassTable))
				{
					// Each user field goes under the key "abaAnalysenMerkmale_" plus its field
					// name. FillFromDataContainer looks for the same key when reading back.
					if (bo.UserDefinedFields.Any())
					{
						foreach (UserDefinedField uf in bo.UserDefinedFields)
						{
							string feldname = "abaAnalysenMerkmale_" + uf.Field;
							string fieldUserDefined = bo.UserFieldClassTable + "_" + uf.Field;

							// A null value clears the key rather than skipping it, so an older
							// value in the container does not survive.
							if (ConversionHelper.IsNullValue(uf.Value))
							{
								Fill(feldname, null);
							}
							else
							{
								// If a conversion throws, the error is swallowed and that key
								// keeps whatever it held before. The other fields are still
								// processed.
								try
								{
									switch (uf.Type)
									{
										case UserDefinedFieldTypEnum.Boolean:
											Fill(feldname, TData.Conversion.ToBoolean(uf.Value));
											break;
										case UserDefinedFieldTypEnum.DateTime:
											Fill(feldname, TData.Conversion.ToNullableDateTime(uf.Value));
											break;
										// Numbers are stored unconverted. DateTime values go
										// through the nullable conversion, so an empty date can
										// come out as null.
										case UserDefinedFieldTypEnum.Number:
											Fill(feldname, uf.Value);
											break;
										case UserDefinedFieldTypEnum.Text:
											Fill(feldname, TData.Conversion.ToString(uf.Value));
											break;
										default:
											Fill(feldname, uf.Value);
											break;
									}
								}
								catch
								{
								}
							}
						}
					}
				}

				// Zusatzfelder
				if (!bo.IstwertNum.HasValue)
					Fill("IstwertNumBool", null);
				else
					Fill("IstwertNumBool", ConversionHelper.ToDBBoolean(bo.IstwertNum.GetValueOrDefault()));
				// Each Bool key is null when the numeric value is missing, and otherwise holds
				// ConversionHelper.ToDBBoolean of that number.
				if (!bo.SollwertNum.HasValue)
					Fill("SollwertNumBool", null);
				else
					Fill("SollwertNumBool", ConversionHelper.ToDBBoolean(bo.SollwertNum.GetValueOrDefault()));
				if (!bo.ToleranzAbsolutMinNum.HasValue)
					Fill("ToleranzAbsolutMinNumBool", null);
				else
					Fill("ToleranzAbsolutMinNumBool", ConversionHelper.ToDBBoolean(bo.ToleranzAbsolutMinNum.GetValueOrDefault()));
				if (!bo.ToleranzAbsolutMaxNum.HasValue)
					Fill("ToleranzAbsolutMaxNumBool", null);
				else
					Fill("ToleranzAbsolutMaxNumBool", ConversionHelper.ToDBBoolean(bo.ToleranzAbsolutMaxNum.GetValueOrDefault()));

				// The combo-box keys are written only when the characteristic has both a type and
				// a mode numerically above AnalysenComboboxModeOff. Mode Custom selects the _Cbo1
				// suffix, and any other active mode selects _Cbo2.
				if (bo.AnalysenMerkmal != null && bo.AnalysenMerkmal.Type.HasValue && bo.AnalysenMerkmal.ComboBoxMode.HasValue && (short)bo.AnalysenMerkmal.ComboBoxMode.Value > (short)ChargenAnalysenEnum.AnalysenComboboxModes.AnalysenComboboxModeOff)
				{
					// For example, a Text characteristic in Custom mode copies IstwertText into
					// "IstwertText_Cbo1". In any other active mode it goes to "IstwertText_Cbo2".
					switch (bo.AnalysenMerkmal.Type.Value)
					{
						case UserDefinedFieldTypEnum.DateTime:
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertDate_Cbo1" : "IstwertDate_Cbo2", bo.IstwertDate);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertDate_Cbo1" : "SollwertDate_Cbo2", bo.SollwertDate);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinDate_Cbo1" : "ToleranzAbsolutMinDate_Cbo2", bo.ToleranzAbsolutMinDate);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxDate_Cbo1" : "ToleranzAbsolutMaxDate_Cbo2", bo.ToleranzAbsolutMaxDate);
							break;
						case UserDefinedFieldTypEnum.Text:
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertText_Cbo1" : "IstwertText_Cbo2", bo.IstwertText);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertText_Cbo1" : "SollwertText_Cbo2", bo.SollwertText);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinText_Cbo1" : "ToleranzAbsolutMinText_Cbo2", bo.ToleranzAbsolutMinText);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxText_Cbo1" : "ToleranzAbsolutMaxText_Cbo2", bo.ToleranzAbsolutMaxText);
							break;
						// For Boolean characteristics the NumBool_Cbo keys get the raw numeric
						// values, not the ToDBBoolean form used for the plain Bool keys.
						case UserDefinedFieldTypEnum.Boolean:
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertNumBool_Cbo1" : "IstwertNumBool_Cbo2", bo.IstwertNum);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertNumBool_Cbo1" : "SollwertNumBool_Cbo2", bo.SollwertNum);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinNumBool_Cbo1" : "ToleranzAbsolutMinNumBool_Cbo2", bo.ToleranzAbsolutMinNum);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxNumBool_Cbo1" : "ToleranzAbsolutMaxNumBool_Cbo2", bo.ToleranzAbsolutMaxNum);
							break;
						// Every type not handled above, Number included, uses the Num_Cbo keys.
						default:
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertNum_Cbo1" : "IstwertNum_Cbo2", bo.IstwertNum);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertNum_Cbo1" : "SollwertNum_Cbo2", bo.SollwertNum);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinNum_Cbo1" : "ToleranzAbsolutMinNum_Cbo2", bo.ToleranzAbsolutMinNum);
							Fill(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxNum_Cbo1" : "ToleranzAbsolutMaxNum_Cbo2", bo.ToleranzAbsolutMaxNum);
							break;
					}
				}

				// TemplateTyp defaults to 0. Only DateTime and Text characteristics replace it
				// with their enum value cast to short, and every other type keeps 0.
				Fill("TemplateTyp", (short)0);
				if (bo.AnalysenMerkmal != null && bo.AnalysenMerkmal.Type.HasValue)
				{
					switch (bo.AnalysenMerkmal.Type.Value)
					{
						case UserDefinedFieldTypEnum.DateTime:
						case UserDefinedFieldTypEnum.Text:
							Fill("TemplateTyp", (short)bo.AnalysenMerkmal.Type.Value);
							break;
					}
				}

				// füllen der Kinderknoten
				FillDataContainerChildren(man, bo);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Clears the child set and adds at most one entry. When the item has no characteristic,
		/// the set is left empty, so no stale child remains.
		/// </summary>
		private void FillDataContainerChildren(Mandant man, AnalysenMerkmaleBaseItem bo)
		{
			DataContainerSet dcs = Analysenmerkmal;
			dcs.Clear();
			if (bo.AnalysenMerkmal != null)
			{
				// The characteristic is wrapped in the Wawi entity type together with the client
				// before it is converted to its own container.
				dcs.Add(AnalysenMerkmaleDataContainer.ToDataContainer(new WawiEntities.AnalysenMerkmaleItem(man, bo.AnalysenMerkmal)));
			}

			SetChild(dcs, "Analysenmerkmal");
		}
		// ------------------------------------------------------------------------------------------
		// FromDataContainer 
		// ------------------------------------------------------------------------------------------
		public T FromDataContainer<T>(Mandant man) where T : AnalysenMerkmaleBaseItem, new()
		{
			// Needs a parameterless constructor, so callers can pick any subtype of the item and
			// get it back already filled.
			var bo = new T();
			
			FillFromDataContainer(man, bo);

			return bo;
		}

		// ------------------------------------------------------------------------------------------
		// Fill From DataContainer
		// ------------------------------------------------------------------------------------------

		public void FillFromDataContainer(Mandant man, AnalysenMerkmaleBaseItem bo)
		{
			// Any exception is logged and rethrown unchanged, as in FillDataContainer.
			try
			{
				// Optimistic Locking
				if (VersionStamp != null)
					bo.Timestamp = ConverterTools.StringToByteArray(TS.Base64Decode(VersionStamp));

				// für Item
				bo.Mandant = DataContainerTools.GetInt16(this, "Mandant");
				bo.MerkmalID = DataContainerTools.GetInt32(this, "MerkmalID");
				// The characteristic type is read from the flat MerkmalType key, not from the
				// child, because the child has not been restored yet.
				UserDefinedFieldTypEnum merkmalTyp = (UserDefinedFieldTypEnum)DataContainerTools.GetInt32(this, "MerkmalType");
				// A saved characteristic (non-zero ID) with type Default is only logged. Reading
				// goes on, and the default branch of the switch below is used.
				if (bo.MerkmalID != 0 && merkmalTyp == UserDefinedFieldTypEnum.Default)
				{
					TraceLog.LogError(string.Format("Wert '{0}' in Datenstrukturfeld '{1}' ist ungültig", merkmalTyp, "MerkmalType"));
				}
				bo.Bezeichnung = GetValue<string>("Bezeichnung");
				bo.Testmethode = GetValue<string>("Testmethode");
				bo.IstwertOperator = GetValue<string>("IstwertOperator");
				// Boolean characteristics take their numbers from the Bool keys, and all other
				// types take them from the plain Num keys.
				switch (merkmalTyp)
				{
					case UserDefinedFieldTypEnum.Boolean:
					{
						bo.IstwertNum = DataContainerTools.GetNullableDecimal(this, "IstwertNumBool");
						bo.SollwertNum = DataContainerTools.GetNullableDecimal(this, "SollwertNumBool");
						bo.ToleranzAbsolutMinNum = DataContainerTools.GetNullableDecimal(this, "ToleranzAbsolutMinNumBool");
						bo.ToleranzAbsolutMaxNum = DataContainerTools.GetNullableDecimal(this, "ToleranzAbsolutMaxNumBool");
						break;
					}
					default:
					{
						bo.IstwertNum = DataContainerTools.GetNullableDecimal(this, "IstwertNum");
						bo.SollwertNum = DataContainerTools.GetNullableDecimal(this, "SollwertNum");
						bo.ToleranzAbsolutMinNum = DataContainerTools.GetNullableDecimal(this, "ToleranzAbsolutMinNum");
						bo.ToleranzAbsolutMaxNum = DataContainerTools.GetNullableDecimal(this, "ToleranzAbsolutMaxNum");
						break;
					}
				}
				bo.IstwertText = GetValue<string>("IstwertText");
				bo.SollwertText = GetValue<string>("SollwertText");
				bo.ToleranzAbsolutMinText = GetValue<string>("ToleranzAbsolutMinText");
				bo.ToleranzAbsolutMaxText = GetValue<string>("ToleranzAbsolutMaxText");
				bo.IstwertDate = GetValue<DateTime?>("IstwertDate");
				bo.SollwertDate = GetValue<DateTime?>("SollwertDate");
				bo.ToleranzAbsolutMinDate = GetValue<DateTime?>("ToleranzAbsolutMinDate");
				bo.ToleranzAbsolutMaxDate = GetValue<DateTime?>("ToleranzAbsolutMaxDate");
				
				bo.Istwert = GetValue<string>("Istwert");
				bo.Sollwert = GetValue<string>("Sollwert");
				bo.ToleranzAbsolutMin = GetValue<string>("ToleranzAbsolutMin");
				bo.ToleranzAbsolutMax = GetValue<string>("ToleranzAbsolutMax");

				// UserdefinedFields
				if (AnalysenMerkmaleBaseItem.SupportsUserFields && !string.IsNullOrWhiteSpace(bo.UserFieldClassTable))
				{
					// The same key prefix as in FillDataContainer is used. Fields whose key is
					// absent from the container keep their current value.
					if (bo.UserDefinedFields.Any())
					{
						foreach (UserDefinedField udf in bo.UserDefinedFields)
						{
							string feldname = "abaAnalysenMerkmale_" + udf.Field;
							string fieldUserDefined = bo.UserFieldClassTable + "_" + udf.Field;

							if (ContainsField(feldname))
							{
								// Both a null value and a value that converts to an empty string
								// become DBNull.
								if (ConversionHelper.IsNullValue(this[feldname]) || string.IsNullOrEmpty(TData.Conversion.ToString(this[feldname])))
								{
									udf.Value = DBNull.Value;
								}
								else
								{
									// If a conversion throws, the error is swallowed and udf.Value
									// keeps its previous value.
									try
									{
										switch (udf.Type)
										{
											case UserDefinedFieldTypEnum.Boolean:
												// Booleans are stored as -1 for true and 0 for
												// false.
												udf.Value = TData.Conversion.ToBoolean(this[feldname]) ? -1 : 0;
												break;
											case UserDefinedFieldTypEnum.DateTime:
												// DateTime.MinValue counts as no date and is stored
												// as DBNull.
												if (TData.Conversion.ToDateTime(this[feldname]) == DateTime.MinValue)
													udf.Value = DBNull.Value;
												else
													udf.Value = TData.Conversion.ToNullableDateTime(this[feldname]);
												break;
											case UserDefinedFieldTypEnum.Number:
												udf.Value = TData.Conversion.ToDecimal(this[feldname]);
												break;
											// PickList and ObjectAttribute values are stored as
											// Int32.
											case UserDefinedFieldTypEnum.PickList:
											case UserDefinedFieldTypEnum.ObjectAttribute:
												udf.Value = TData.Conversion.ToInt32(this[feldname]);
												break;
											case UserDefinedFieldTypEnum.Text:
												udf.Value = TData.Conversion.ToString(this[feldname]);
												break;
											default:
												udf.Value = TData.Conversion.ToString(this[feldname]);
												break;
										}
									}
									catch
									{
									}
								}
							}
						}
					}
				}

				// This must run before the combo-box step, because that step reads
				// bo.AnalysenMerkmal, which this call sets. Moving it later would make the step
				// see null and skip every combo key.
				FillFromDataContainerChildren(man, bo);

				// Zusätzliche Properties
				if (bo.AnalysenMerkmal != null && bo.AnalysenMerkmal.Type.HasValue && bo.AnalysenMerkmal.ComboBoxMode.HasValue && (short)bo.AnalysenMerkmal.ComboBoxMode.Value > (short)ChargenAnalysenEnum.AnalysenComboboxModes.AnalysenComboboxModeOff)
				{
					object obj;
					switch (bo.AnalysenMerkmal.Type.Value)
					{
						case UserDefinedFieldTypEnum.DateTime:
							// For example, in Custom mode a present "IstwertDate_Cbo1" replaces
							// the IstwertDate read from "IstwertDate".
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertDate_Cbo1" : "IstwertDate_Cbo2", out obj))
								bo.IstwertDate = obj == null ? null : (DateTime?)ConversionHelper.ToDateTime(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertDate_Cbo1" : "SollwertDate_Cbo2", out obj))
								bo.SollwertDate = obj == null ? null : (DateTime?)ConversionHelper.ToDateTime(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinDate_Cbo1" : "ToleranzAbsolutMinDate_Cbo2", out obj))
								bo.ToleranzAbsolutMinDate = obj == null ? null : (DateTime?)ConversionHelper.ToDateTime(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxDate_Cbo1" : "ToleranzAbsolutMaxDate_Cbo2", out obj))
								bo.ToleranzAbsolutMaxDate = obj == null ? null : (DateTime?)ConversionHelper.ToDateTime(obj);
							break;
						case UserDefinedFieldTypEnum.Text:
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertText_Cbo1" : "IstwertText_Cbo2", out obj))
								bo.IstwertText = obj == null ? null : ConversionHelper.ToString(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertText_Cbo1" : "SollwertText_Cbo2", out obj))
								bo.SollwertText = obj == null ? null : ConversionHelper.ToString(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinText_Cbo1" : "ToleranzAbsolutMinText_Cbo2", out obj))
								bo.ToleranzAbsolutMinText = obj == null ? null : ConversionHelper.ToString(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxText_Cbo1" : "ToleranzAbsolutMaxText_Cbo2", out obj))
								bo.ToleranzAbsolutMaxText = obj == null ? null : ConversionHelper.ToString(obj);
							break;
						// Every type other than DateTime and Text reads the Num_Cbo keys into the
						// decimal properties.
						default:
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "IstwertNum_Cbo1" : "IstwertNum_Cbo2", out obj))
								bo.IstwertNum = obj == null ? null : (decimal?)ConversionHelper.ToDecimal(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "SollwertNum_Cbo1" : "SollwertNum_Cbo2", out obj))
								bo.SollwertNum = obj == null ? null : (decimal?)ConversionHelper.ToDecimal(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMinNum_Cbo1" : "ToleranzAbsolutMinNum_Cbo2", out obj))
								bo.ToleranzAbsolutMinNum = obj == null ? null : (decimal?)ConversionHelper.ToDecimal(obj);
							if (this.TryGetValue(bo.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom ? "ToleranzAbsolutMaxNum_Cbo1" : "ToleranzAbsolutMaxNum_Cbo2", out obj))
								bo.ToleranzAbsolutMaxNum = obj == null ? null : (decimal?)ConversionHelper.ToDecimal(obj);
							break;
					}
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
		
		/// <summary>
		/// Clears the characteristic first, so a missing or empty child set leaves it null rather
		/// than holding an older object.
		/// </summary>
		private void FillFromDataContainerChildren(Mandant man, AnalysenMerkmaleBaseItem bo)
		{
			bo.AnalysenMerkmal = null;
			if (Analysenmerkmal != null)
			{
				var dcs = GetChild("Analysenmerkmal") as DataContainerSet;
				if (dcs != null)
				{
					// Only the first child is converted, and the break ignores any others. The
					// Wawi entity returned is cast to the AnalysenMerkmaleItem type from the
					// ChargenAnalysen entities namespace.
					foreach (AnalysenMerkmaleDataContainer child in dcs)
					{
						WawiEntities.AnalysenMerkmaleItem boChild = child.FromDataContainer(man);
						bo.AnalysenMerkmal = (AnalysenMerkmaleItem)boChild;
						break;
					}
				}
			}
		}
	}
}
