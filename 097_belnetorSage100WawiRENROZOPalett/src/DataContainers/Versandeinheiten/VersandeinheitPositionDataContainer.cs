/*
 * Converts a shipping-unit position between its business object (VersandeinheitPositionContainer)
 * and this transfer container, in both directions. ToDataContainer and both FillDataContainer
 * overloads route to FillDto. FillDto writes the encoded key, a version stamp, the scalar quantity
 * and article fields, user-defined fields under a prefix, and then the Chargen and Seriennummern
 * child sets. FromDataContainer and FillBo route to FillBoIntern. FillBoIntern decodes the key and
 * copies the fields back unless the position is marked deleted, rebuilds both child collections
 * without deleted entries, and derives ChargenText and SeriennummernText from them. Both
 * directions log any exception and rethrow it.
 */
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared;
using belnetor.Shared.Data;
using System.Collections.Generic;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten
{
	/// <summary>
	/// A transfer container for one position. It holds the position's fields by name, plus the
	/// charge and serial-number child sets, which are stored as named children.
	/// </summary>
	public class VersandeinheitPositionDataContainer : DataContainer
	{
		#region fields

		/// <summary>
		/// KeyField1 to KeyField3 name the fields that hold the three key parts. They follow the
		/// same order as the parts encoded into KeyValue: shipping unit, year, then StID.
		/// </summary>
		internal const string KeyField1 = "Versandeinheit",
							 KeyField2 = "Belegjahr",
							 KeyField3 = "StID",
							 KeyField4 = "",
							 KeyField5 = "";

		#endregion

		#region ctor

		/// <summary>
		/// Creates empty child sets so that FillDataContainerChildren can clear and refill them
		/// without a null check.
		/// </summary>
		public VersandeinheitPositionDataContainer()
		{
			Chargen = new DataContainerSet<VersandeinheitMengenPositionChargeDataContainer>();
			Seriennummern = new DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer>();
		}

		/// <summary>
		/// Child sets are only created when the copied container did not already carry them, so
		/// existing children are kept.
		/// </summary>
		public VersandeinheitPositionDataContainer(DataContainer dc)
			: base(dc)
		{
			if (Chargen == null) Chargen = new DataContainerSet<VersandeinheitMengenPositionChargeDataContainer>();
			if (Seriennummern == null) Seriennummern = new DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer>();
		}

		#endregion

		#region child properties

		/// <summary>
		/// Stored as the child named "Chargen". The getter returns whatever was last set under that
		/// name.
		/// </summary>
		public DataContainerSet<VersandeinheitMengenPositionChargeDataContainer> Chargen
		{
			get { return GetChild<DataContainerSet<VersandeinheitMengenPositionChargeDataContainer>>("Chargen"); }
			set { SetChild(value, "Chargen"); }
		}

		public DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer> Seriennummern
		{
			get { return GetChild<DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer>>("Seriennummern"); }
			set { SetChild(value, "Seriennummern"); }
		}

		#endregion

		#region Wandlung

		#region Wandlung BO -> DTO
		/// <summary>
		/// Erstellt Data-Transfer-Container VersandeinheitPositionDataContainer aus eigenem Typ VersandeinheitPositionContainer 
		/// </summary>
		/// <param name="man"></param>
		/// <param name="item"></param>
		/// <returns></returns>
		public static VersandeinheitPositionDataContainer ToDataContainer(Mandant man, VersandeinheitPositionContainer item)
		{
			// Creates a fresh container and fills it from the business object through FillDto.
			var c = new VersandeinheitPositionDataContainer();
			c.FillDataContainer(man, item);
			return c;
		}
		/// <summary>
		/// Füllt sich selbst (DataFransferContainer vom eigenen Typ) mit dem übergebenen Business-Object VersandeinheitPositionContainer
		/// </summary>
		/// <param name="man"></param>
		/// <param name="bo"></param>
		public void FillDataContainer(Mandant man, VersandeinheitPositionContainer bo)
		{
			FillDto(man, this, bo);
		}
		/// <summary>
		/// Füllt den übergebenen Data-Transfer-Container VersandeinheitPositionDataContainer mit Daten aus dem übergebenen Business-Objekt
		/// </summary>
		/// <param name="man"></param>
		/// <param name="dto"></param>
		/// <param name="bo"></param> 
		public static void FillDataContainer(Mandant man, VersandeinheitPositionDataContainer dto, VersandeinheitPositionContainer bo)
		{
			FillDto(man, dto, bo);
		}
		#endregion

		#region Wandlung DTO -> BO
		/// <summary>
		/// Erstellt ein neues Business-Object vom eigenen Typ VersandeinheitPositionContainer aus sich selbst (eigener Data-Transfer-Container VersandeinheitPositionDataContainer)
		/// </summary>
		/// <param name="man"></param>
		/// <returns></returns>
		public VersandeinheitPositionContainer FromDataContainer(Mandant man)
		{
			// Creates a new business object for the given client and fills it from this container
			// through FillBoIntern.
			var c = new VersandeinheitPositionContainer(man);

			FillBoIntern(man, c, this);
			return c;
		}
		/// <summary>
		/// Füllt das übergebene Business-Object aus dem übergebenen Data-Transfer-Container VersandeinheitPositionDataContainer
		/// </summary>
		/// <param name="man"></param>
		/// <param name="bo"></param> 
		/// <param name="dto"></param>
		public static void FillBo(Mandant man, VersandeinheitPositionContainer bo, VersandeinheitPositionDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}
		#endregion

		#region Wandl-Helfer
		/// <summary>
		/// Copies one business object into the container. Client infos come first, then the keys
		/// and fields, then the user-defined fields, and the child sets last. Any exception is
		/// logged and rethrown, so the caller sees the failure even if the container is half
		/// filled.
		/// </summary>
		private static void FillDto(Mandant man, VersandeinheitPositionDataContainer dto, VersandeinheitPositionContainer bo)
		{

			try
			{
				var bag = bo.Bag;
				DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // The key has three parts, in the order FillBoIntern decodes them. With
                // Versandeinheit 4711, Belegjahr 23 and StID 5 the parts are "4711", "23", "5".
                // When Versandeinheit is 0, all three parts are "0", whatever Belegjahr and StID
                // hold.
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Versandeinheit == 0 ? new[] { "0", "0", "0" } : new[] { bo.Versandeinheit.ToString(), bo.Belegjahr.ToString(), bo.StID.ToString() });
				// The stamp is built from a new eight-byte array on every call, so it is the same
				// for every position and carries nothing from bo.
				dto.VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				dto.Fill(KeyField1, bo.Versandeinheit);
				dto.Fill(KeyField2, bo.Belegjahr);

				dto.Fill("CollectionKey", bo.CollectionKey);
				dto.Fill("Position", bo.Position);
				dto.Fill("TmpDialogData", bo.TmpDialogData);

				dto.Fill(KeyField1, bo.Versandeinheit);					
				dto.Fill(KeyField2, bo.Belegjahr);
				dto.Fill(KeyField3, bo.StID);

				dto.Fill("ReferenzStID", bo.ReferenzStID);
				dto.Fill("Artikelnummer", bo.Artikelnummer);
				// ArtikelnummerShow repeats the article number. FillBoIntern reads only
				// Artikelnummer back.
				dto.Fill("ArtikelnummerShow", bo.Artikelnummer);
				dto.Fill("AuspraegungID", bo.AuspraegungID);
				dto.Fill("AuspraegungText", bo.AuspraegungText);
				dto.Fill("Bezeichnung1", bo.Bezeichnung1);
				dto.Fill("Bezeichnung2", bo.Bezeichnung2);

				dto.Fill("MengeBasis", bo.MengeBasis);
				dto.Fill("MengeBasisNks", bo.MengeBasisNks);
				dto.Fill("MengeartHandelseinheit", bo.MengeartHandelseinheit);
				dto.Fill("MengeHandelseinheiten", bo.MengeHandelseinheiten);
				// The field name differs from the property MEHandelseinheit. FillBoIntern maps the
				// same name back to MEHandelseinheit, so both sides must change together.
				dto.Fill("MengeneinheitHandelseinheiten", bo.MEHandelseinheit);
				dto.Fill("MengeHandelseinheitNks", bo.MengeHandelseinheitNks);
				dto.Fill("MengeHandelseinheitUmrechnung", bo.MengeHandelseinheitUmrechnung);
				dto.Fill("MengeartVerbrauchereinheit", bo.MengeartVerbrauchereinheit);

				// Without a consumer-unit quantity type, the consumer quantities, units,
				// per-trade-unit count and conversion are all written as null. Only the decimal
				// places are still copied from bo.
				if (bo.MengeartVerbrauchereinheit == null)
				{
					dto.Fill("MengeVerbrauchereinheiten", null);
					dto.Fill("MengeneinheitVerbrauchereinheiten", null);
					dto.Fill("MengeVerbrauchereinheitNks", bo.MengeVerbrauchereinheitNks);
					dto.Fill("MengeVerbrauchereinheitenJeHandelseinheit", null);
					dto.Fill("MengeneinheitVerbrauchereinheitenJeHandelseinheit", null);
					dto.Fill("MengeVerbrauchereinheitUmrechnung", null);
				}
				else
				{
					dto.Fill("MengeVerbrauchereinheiten", bo.MengeVerbrauchereinheiten);
					dto.Fill("MengeneinheitVerbrauchereinheiten", bo.MEVerbrauchereinheit);
					dto.Fill("MengeVerbrauchereinheitNks", bo.MengeVerbrauchereinheitNks);
					dto.Fill("MengeVerbrauchereinheitenJeHandelseinheit", bo.MengeVerbrauchereinheitenJeHandelseinheit);
					// This field receives the same unit as MengeneinheitVerbrauchereinheiten. No
					// separate unit is kept for the per-trade-unit count.
					dto.Fill("MengeneinheitVerbrauchereinheitenJeHandelseinheit", bo.MEVerbrauchereinheit);
					dto.Fill("MengeVerbrauchereinheitUmrechnung", bo.MengeVerbrauchereinheitUmrechnung);
				}

				dto.Fill("MitChargen", bo.MitChargen);
				dto.Fill("MitSeriennummern", bo.MitSeriennummern);

				dto.Fill("ChargenText", bo.ChargenText);
				dto.Fill("SeriennummernText", bo.SeriennummernText);

				#region Zusatzfelder mit Prefix befüllen

				// Each user-defined field is written as "abaPalettenPos_" plus its field name, so
				// the field Farbe becomes abaPalettenPos_Farbe. Null values are written as null.
				// Boolean, Date and Text values are converted, while Float and every other type,
				// Int and Key included, are written unchanged.
				if (VersandeinheitPositionContainer.SupportsUserFields)
				{
					if (bo.UserDefinedFields.Any())
					{
						foreach (var field in bo.UserDefinedFields)
						{
							var fieldname = "abaPalettenPos_" + field.Field;

							if (ConversionHelper.IsNullValue(field.Value))
							{
								dto.Fill(fieldname, null);
								continue;
							}

							try
							{
								switch (field.Type)
								{
									case UserDefinedFieldTypEnum.Boolean:
										dto.Fill(fieldname, Conversion.ToBoolean(field.Value));
										break;
									case UserDefinedFieldTypEnum.Date:
										dto.Fill(fieldname, Conversion.ToNullableDateTime(field.Value, false));
										break;
									case UserDefinedFieldTypEnum.Float:
										dto.Fill(fieldname, field.Value);
										break;
									case UserDefinedFieldTypEnum.Text:
										dto.Fill(fieldname, Conversion.ToString(field.Value, false));
										break;
									default:
										dto.Fill(fieldname, field.Value);
										break;
								}
							}
							catch (Exception ex)
							{
								// A failed conversion only logs the error; that field gets no
								// value written and the loop moves on to the next field.
								TraceLog.Logger.Error("Zusatzfeld " + fieldname + ": " + ex.Message + " " + Environment.NewLine + @"StackTrace:" + Environment.NewLine + ex.StackTrace);
							}
						}
					}
				}
				#endregion

				// Children are filled after the scalar fields, from the same business object.
				FillDataContainerChildren(man, dto, bo);
			}
			catch (Exception ex)
			{
				TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + @"StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}

		/// <summary>
		/// Copies the container back into the business object. Client infos and keys are always
		/// taken over, but the scalar and user-defined fields only when the position is not
		/// deleted. The child collections and the two text fields are rebuilt in every case.
		/// </summary>
		private static void FillBoIntern(Mandant man, VersandeinheitPositionContainer bo, VersandeinheitPositionDataContainer dto)
		{
			try
			{
				//aller ErstSuperklasse befüllen!!!!!!!!!!!!!
                var bag = bo.Bag;
				DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// If the key is missing or has fewer than three parts, bo keeps its current key
				// values. StID is read as a 16-bit value and then widened to int.
				var aKey = DataContainerHelper.DecodeKeys(dto.KeyValue);
                if (aKey != null && aKey.Length >= 3)
                {
					bo.Versandeinheit = Conversion.ToInt64(aKey[0]);
					bo.Belegjahr = Conversion.ToInt16(aKey[1]);
					bo.StID = (int)Conversion.ToInt16(aKey[2]);
				}

				// A position counts as deleted when the container state is Deleted or the bag
				// holds a non-zero IsDeleted parameter. In that case bo keeps its previous field
				// values.
				var isDeleted = dto.State == DataContainerState.Deleted
					|| (bo.Bag.ExistParameter("IsDeleted") && bo.Bag.ShortValues["IsDeleted"] != 0);

				if (!isDeleted)
				{
					bo.Position = Conversion.ToString(dto["Position"], false);
					bo.TmpDialogData = Conversion.ToString(dto["TmpDialogData"], false);

					bo.ReferenzStID = dto.GetNullableInt16("ReferenzStID");
					bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"], false);
					bo.AuspraegungID = Conversion.ToInt32(dto["AuspraegungID"]);
					bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"], false);
					bo.Bezeichnung1 = Conversion.ToString(dto["Bezeichnung1"], false);
					bo.Bezeichnung2 = Conversion.ToString(dto["Bezeichnung2"], false);

					bo.MengeBasis = Conversion.ToDecimal(dto["MengeBasis"], false);
					bo.MengeBasisNks = Conversion.ToInt16(dto["MengeBasisNks"]);
					// The nullable short is cast directly to the quantity-type enum, so a stored
					// null stays null.
					bo.MengeartHandelseinheit = (ArtikelMengenart?)dto.GetNullableInt16("MengeartHandelseinheit");
					bo.MengeHandelseinheiten = Conversion.ToDecimal(dto["MengeHandelseinheiten"], false);
					bo.MengeHandelseinheitNks = Conversion.ToInt16(dto["MengeHandelseinheitNks"]);
					bo.MEHandelseinheit = Conversion.ToString(dto["MengeneinheitHandelseinheiten"], false);
					bo.MengeHandelseinheitUmrechnung = dto.GetNullableDecimal("MengeHandelseinheitUmrechnung");
					bo.MengeartVerbrauchereinheit = dto.GetNullableInt16("MengeartVerbrauchereinheit");
					bo.MengeVerbrauchereinheiten = Conversion.ToDecimal(dto["MengeVerbrauchereinheiten"], false);
					bo.MEVerbrauchereinheit = Conversion.ToString(dto["MengeneinheitVerbrauchereinheiten"], false);
					bo.MengeVerbrauchereinheitNks = Conversion.ToInt16(dto["MengeVerbrauchereinheitNks"]);
					bo.MengeVerbrauchereinheitenJeHandelseinheit = Conversion.ToDecimal(dto["MengeVerbrauchereinheitenJeHandelseinheit"], false);
					// Stored as decimal in the container, but the business object holds a nullable
					// double.
					bo.MengeVerbrauchereinheitUmrechnung = (double?)dto.GetNullableDecimal("MengeVerbrauchereinheitUmrechnung");

					bo.MitChargen = Conversion.ToBoolean(dto["MitChargen"]);
					bo.MitSeriennummern = Conversion.ToBoolean(dto["MitSeriennummern"]);


					#region Zusatzfelder ohne Prefix befüllen

					// Only user fields that bo already knows are read back, without their prefix.
					// A field absent from the container keeps its current value. A null or empty
					// value becomes DBNull.
					if (VersandeinheitPositionContainer.SupportsUserFields)
					{
						if (bo.UserDefinedFields.Any())
						{
							foreach (var field in bo.UserDefinedFields)
							{
								var fieldnameWithPrefix = "abaPalettenPos_" + field.Field;
								if (dto.ContainsField(fieldnameWithPrefix))
								{
									if (ConversionHelper.IsNullValue(dto[fieldnameWithPrefix]) || string.IsNullOrEmpty(Conversion.ToString(dto[fieldnameWithPrefix], false)))
									{
										field.Value = DBNull.Value;
										continue;
									}
									try
									{
										switch (field.Type)
										{
											case UserDefinedFieldTypEnum.Boolean:
												// Booleans are stored as -1 for true and 0 for
												// false. A client value of true therefore becomes
												// -1.
												field.Value = (Conversion.ToBoolean(dto[fieldnameWithPrefix]) ? -1 : 0);
												break;
											case UserDefinedFieldTypEnum.Date:
												//gelegentlich wird vom Client der MinValue als Default zurückgegeben
												if (Conversion.ToDateTime(dto[fieldnameWithPrefix], false) == DateTime.MinValue)
													field.Value = DBNull.Value;
												else
													field.Value = Conversion.ToNullableDateTime(dto[fieldnameWithPrefix], false);
												break;
											case UserDefinedFieldTypEnum.Float:
												field.Value = Conversion.ToDecimal(dto[fieldnameWithPrefix], false);
												break;
											case UserDefinedFieldTypEnum.Int:
											case UserDefinedFieldTypEnum.Key:
												// Int and Key fields share this conversion to a
												// 32-bit integer.
												field.Value = Conversion.ToInt32(dto[fieldnameWithPrefix]);
												break;
											case UserDefinedFieldTypEnum.Text:
												field.Value = Conversion.ToString(dto[fieldnameWithPrefix], false);
												break;
											default:
												field.Value = Conversion.ToString(dto[fieldnameWithPrefix], false);
												break;
										}
									}
									catch (Exception ex)
									{
										// As when filling the container, a failing field is logged
										// and left unchanged, and the remaining fields are still
										// processed.
										TraceLog.Logger.Error("Zusatzfeld " + fieldnameWithPrefix + ": " + ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
									}
								}
							}
						}
					}
					#endregion
				}

				// Child collections must be rebuilt before the two text fields, because both texts
				// are derived from bo's collections, not from container fields.
				FillFromDataContainerChildren(man, dto, bo);

                // Chargen
                bo.ChargenText = ChargeHelper.ToChargenText(bo.Chargen.ToChargePositionItemCollection(), true);

                // Seriennummern
                var snList = new List<string>();
				// Blank or whitespace serial numbers are skipped and the rest are joined with
				// semicolons. For "A1", " " and "B2" the text is "A1;B2".
				bo.Seriennummern.Where(s => !string.IsNullOrWhiteSpace(s.Seriennummer)).ForEach(p => snList.Add(p.Seriennummer));
				bo.SeriennummernText = string.Join(";", snList);
			}
			catch (Exception ex)
			{
				TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
			}
		}

		/// <summary>
		/// Clears each child set and adds one container per item of the business object. A null
		/// collection on bo leaves the set empty. Charges also receive MengeBasisNks for their
		/// decimal places. Each set is then stored again under its child name.
		/// </summary>
		private static void FillDataContainerChildren(Mandant man, VersandeinheitPositionDataContainer dto, VersandeinheitPositionContainer bo)
		{
			#region Chargen
			{
				var dcSet = dto.Chargen;
				dcSet.Clear();
				bo.Chargen?.ForEach(p => dcSet.Add(VersandeinheitMengenPositionChargeDataContainer.ToDataContainer(man, p, bo.MengeBasisNks)));
				dto.SetChild(dcSet, "Chargen");
			}
			#endregion

			#region Seriennummern
			{
				var dcSet = dto.Seriennummern;
				dcSet.Clear();
				bo.Seriennummern?.ForEach(p => dcSet.Add(VersandeinheitMengenPositionSeriennummerDataContainer.ToDataContainer(man, p)));

				dto.SetChild(dcSet, "Seriennummern");
			}
			#endregion
		}

		/// <summary>
		/// Replaces both collections of the business object with the container's children. Entries
		/// whose state is Deleted are dropped, so deleting a child in the container removes it from
		/// bo. A null child set leaves the collection empty.
		/// </summary>
		private static void FillFromDataContainerChildren(Mandant man, VersandeinheitPositionDataContainer dto, VersandeinheitPositionContainer bo)
		{
			#region Chargen
			{
				var col = bo.Chargen;
				col.Clear();
				if (dto.Chargen != null)
				{
					foreach (var dc in dto.Chargen)
					{
						// The conversion runs before the state check, so deleted entries are still
						// converted and then discarded.
						var p = dc.FromDataContainer2(man);
						if (dc.State == DataContainerState.Deleted)
							continue;
						col.Add(p);
					}
				}
			}
			#endregion

			#region Seriennummern
			{
				var col = bo.Seriennummern;
				col.Clear();
				if (dto.Seriennummern != null)
				{
					foreach (var dc in dto.Seriennummern)
					{
						// Serial numbers follow the same rule as charges: converted first, then
						// skipped when their state is Deleted.
						var p = dc.FromDataContainer2(man);
						if (dc.State == DataContainerState.Deleted)
							continue;
						col.Add(p);
					}
				}
			}
			#endregion			
		}
		#endregion

		#endregion Wandlung
	}
}
