/*
 * Represents one reference row of an MDE document position with its in-memory children: lots (each
 * with analyses), serial numbers, pallets (each with colli) and colli. The Add methods create
 * children. Clone deep-copies the child lists. SetMenge and ToMengePositionItem move quantities,
 * lots and serials from and to a MengePositionItem. UpdateKeys copies this row's key columns onto
 * every child and numbers the children, so it belongs after the keys are set and before children
 * are stored. Parameters hold values in memory only.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using System;
using System.Collections.Generic;

namespace belnetor.Mde
{
	/// <summary>
	/// Hinweis: wird in SatzMDEBelegPositionReferenz gemappt
	/// CREATE TABLE [dbo].[abaMdeBelegPositionReferenz](
	/// 	[AenderungsNr] [int] NOT NULL,
	/// 	[Mandant] [smallint] NOT NULL,
	/// 	[MachineID] [nvarchar](128) NOT NULL,
	/// 	[SessionID] [int] NOT NULL,
	/// 	[MdeBelID] [bigint] NOT NULL,
	/// 	[MdeBelPosID] [int] NOT NULL,
	/// 	[ReferenzBelPosID] [int] NOT NULL,
	/// 	[Menge] [decimal](18, 4) NULL,
	/// 	[MengeBasis] [decimal](18, 4) NULL,
	/// 	[MengeVerarbeitet] [decimal](18, 4) NULL,
	/// 	[MengeBasisGescannt] [decimal](18, 4) NULL,
	/// 	[VorPosID] [int] NULL,
	/// 	[Liefertermin] [datetime] NULL,
	/// 	[Kostenstelle] [nvarchar](24) NULL,
	/// 	[Kostentraeger] [nvarchar](24) NULL,
	/// 	[MdeFehler] [nvarchar](2000) NULL,
	/// 	[MdeWarnungen] [nvarchar](2000) NULL,
	/// 	[BelPosIdELBELOR] [int] NULL,
	/// 	[ReferenzBelID] [int] NULL,
	/// 	[Referenznummer] [nvarchar](128) NULL,
	/// 	[ReferenzTyp] [nvarchar](128) NULL,
	/// 	[ReferenzA0Empfaenger] [nvarchar](128) NULL,
	/// 	[ReferenzA1AdressNr] [int] NULL,
	/// 	[IstVerarbeitet] [tinyint] NOT NULL default(0),
	/// 	[BelIdELBELOR] [int] NULL,
	/// 	[BelegnummerELBELOR] [nvarchar](128) NULL,
	/// 	[ReferenzBelPosStID] [int] NOT NULL DEFAULT 0,
	///   [RowGuid] [uniqueidentifier] ROWGUIDCOL  NOT NULL DEFAULT (newsequentialid()),
	/// </summary>
	public class MdeBelegPositionReferenz
	{
		public int AenderungsNr { get; set; }
		public short Mandant { get; set; }
		public string MachineID { get; set; }
		public int SessionID { get; set; }
		public long MdeBelID { get; set; }
		public int MdeBelPosID { get; set; }
		public int ReferenzBelPosID { get; set; }
		public decimal? Menge { get; set; }
		public decimal? MengeBasis { get; set; }
		public decimal? MengeVerarbeitet { get; set; }
		public decimal? MengeBasisGescannt { get; set; }
		public int? VorPosID { get; set; }
		public DateTime? Liefertermin { get; set; }
		public string Kostenstelle { get; set; }
		public string Kostentraeger { get; set; }
		public string MdeFehler { get; set; }
		public string MdeWarnungen { get; set; }
		public int? BelPosIdELBELOR { get; set; }
		public int? ReferenzBelID { get; set; }
		public string Referenznummer { get; set; }
		public string ReferenzTyp { get; set; }
		public string ReferenzA0Empfaenger { get; set; }
		public int? ReferenzA1AdressNr { get; set; }
		public bool IstVerarbeitet { get; set; }
		public int? BelIdELBELOR { get; set; }
		public string BelegnummerELBELOR { get; set; }
		public int ReferenzBelPosStID { get; set; }

		#region helper
		[SqlIgnoreProperty]
		public string CollectionKey => ToParameterReferenceString();

		[SqlIgnoreProperty]
		public Guid RowGuid { get; set; }

		[SqlIgnoreProperty]
		public List<MdeBelegPositionReferenzCh> Chargen { get; set; } = new List<MdeBelegPositionReferenzCh>();

		[SqlIgnoreProperty]
		public List<MdeBelegPositionReferenzSn> Serien { get; set; } = new List<MdeBelegPositionReferenzSn>();

		[SqlIgnoreProperty]
		public List<MdeBelegPositionReferenzPal> Paletten { get; set; } = new List<MdeBelegPositionReferenzPal>();

		[SqlIgnoreProperty]
		public List<MdeBelegPositionReferenzColli> Collis { get; set; } = new List<MdeBelegPositionReferenzColli>();

		[SqlIgnoreProperty]
		public ErrorCollection Errors { get; set; } = new ErrorCollection();

		/// <summary>
		/// Owning position: SetMenge takes the unit conversion from it, and
		/// ToParameterReferenceString takes the position index.
		/// </summary>
		[SqlIgnoreProperty]
		public MdeBelegPosition Parent { get; set; }

		#endregion

		#region parameter
		[SqlIgnoreProperty]
		public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();
		#endregion

		#region methods
		public MdeBelegPositionReferenz Clone(MdeBelegPosition parent = null)
		{
			// MemberwiseClone copies list references as well, so each child list is replaced below
			// to keep the copy independent.
			var clone = (MdeBelegPositionReferenz)this.MemberwiseClone();

			// Without a new parent the copy stays under the same position as the original.
			clone.Parent = parent == null ? Parent : parent;

			clone.Chargen = new List<MdeBelegPositionReferenzCh>();
			foreach (var item in Chargen)
				clone.Chargen.Add(item.Clone(clone));

			clone.Serien = new List<MdeBelegPositionReferenzSn>();
			foreach (var item in Serien)
				clone.Serien.Add(item.Clone());

			clone.Collis = new List<MdeBelegPositionReferenzColli>();
			foreach (var item in Collis)
				clone.Collis.Add(item.Clone(clone));

			clone.Paletten = new List<MdeBelegPositionReferenzPal>();
			foreach (var item in Paletten)
				clone.Paletten.Add(item.Clone());

			// Parameters are not carried over, whereas lot and serial clones copy their own
			// dictionaries.
			clone.Parameters = new Dictionary<string, object>();

			return clone;
		}

		public MdeBelegPositionReferenzPal AddPalette(long nve = 0, short belegJahr = 0, int stId = 0)
		{
			// The pallet gets no key values here; UpdateKeys fills them.
			var pal = new MdeBelegPositionReferenzPal
			{
				Versandeinheit = nve,
				Belegjahr = belegJahr,
				StID = stId,
			};
			Paletten.Add(pal);
			return pal;
		}

		public MdeBelegPositionReferenzCh AddCharge(string charge, decimal? menge)
		{
			// Duplicate lot names are not checked; each call appends a new lot.
			var ch = new MdeBelegPositionReferenzCh
			{
				Charge = charge,
				Menge = menge,
				Parent = this,
			};
			Chargen.Add(ch);
			return ch;
		}

		public MdeBelegPositionReferenzSn AddSeriennummer(string seriennummer)
		{
			var sn = new MdeBelegPositionReferenzSn
			{
				Seriennummer = seriennummer,
				Parent = this,
			};
			Serien.Add(sn);
			return sn;
		}

		public MdeBelegPositionReferenzColli AddColli(string grai, decimal? menge)
		{
			var colli = new MdeBelegPositionReferenzColli
			{
				GRAI = grai,
				Menge = menge,
				Parent = this,
			};
			Collis.Add(colli);
			return colli;
		}

		public MengePositionItem ToMengePositionItem(int lagerPlatzId)
		{
			// Keeps both lots and serial numbers.
			return ToMengePositionItem(lagerPlatzId, false, false);
		}

		public MengePositionItem ToMengePositionItem(int lagerPlatzId, bool resetChargen, bool resetSerienNr)
		{
			var mengenPosImpl = new MengePositionItem
			{
				MengeBasis = MengeBasis.GetValueOrDefault(),
				LagerPlatzId = lagerPlatzId,
			};

			// With resetChargen set, Chargen keeps whatever MengePositionItem initialises it to.
			if (!resetChargen)
				mengenPosImpl.Chargen = Chargen.ToChargePositionItemCollection();

			if (!resetSerienNr)
				mengenPosImpl.Seriennummern = Serien.ToSeriennummerPositionItemCollection();

			return mengenPosImpl;
		}

		public string ToParameterReferenceString()
		{
			var parRef = "";
			// Session, machine, document, position index, reference id and reference sub-id
			// together form the key, so two references differ only if one of these differs.
			parRef = StringExpression.SetParameter(parRef, "MDE-Session", SessionID.ToString());
			parRef = StringExpression.SetParameter(parRef, "MDE-MachineID", MachineID);
			parRef = StringExpression.SetParameter(parRef, "MDE-BelegID", MdeBelID.ToString());
			parRef = StringExpression.SetParameter(parRef, "MDE-BelPosID", MdeBelPosID.ToString());
			// Needs Parent; the position index comes from it.
			parRef = StringExpression.SetParameter(parRef, "MDE-Position", Parent.PosIndex.ToString());
			parRef = StringExpression.SetParameter(parRef, "MDE-PositionReferenz", ReferenzBelPosID.ToString());
			parRef = StringExpression.SetParameter(parRef, "MDE-PositionReferenzSt", ReferenzBelPosStID.ToString());

			return parRef;
		}

		public void SetMenge(MengePositionItem menge)
		{
			// The base quantity is always taken over.
			MengeBasis = menge.MengeBasis;

			// update Menge ans MEE (Beleg-Mengeninhalt) anpassen
			if (Parent != null)
				Menge = Parent.MengenCalculator.GetMenge(MengeBasis.GetValueOrDefault(), Parent.MengeArt.GetValueOrDefault());

			// die chargenanalysen merken
			var chList = new List<MdeBelegPositionReferenzCh>();
			// The old lots are copied before clearing so that their analyses can be restored
			// afterwards.
			foreach (var item in Chargen)
				chList.Add(item.Clone());
			// die chargen zurücksetzen
			Chargen.Clear();

			foreach (var chInfo in menge.Chargen)
			{
				// New lots carry only name and quantity, with no Parent or keys, until UpdateKeys
				// runs.
				Chargen.Add(new MdeBelegPositionReferenzCh
				{
					Charge = chInfo.Charge,
					Menge = chInfo.Menge,
				});
			}

			// und die analysen zurückspielen
			foreach (var item in chList)
			{
				// Lot names match case-insensitively, and only the first match gets the analyses.
				// Analyses of lots missing from the new quantity are dropped.
				var ch = Chargen.Find(c => c.Charge.ToLower() == item.Charge.ToLower());
				if (ch == null)
					continue;
				foreach (var analyse in item.Analysen)
					ch.Analysen.Add(analyse.Clone());
			}

			// Serials are replaced outright, keeping only the number. Pallets and colli are left
			// unchanged.
			Serien.Clear();
			foreach (var snInfo in menge.Seriennummern)
			{
				Serien.Add(new MdeBelegPositionReferenzSn
				{
					Seriennummer = snInfo.Seriennummer,
				});
			}
		}

		public void ResetMenge()
		{
			// new decimal() is 0, so the quantities become 0 rather than null. Pallets and colli
			// stay as they are.
			var decimalNull = new decimal();
			MengeBasis = decimalNull;
			Menge = decimalNull;
			Chargen.Clear();
			Serien.Clear();
		}

		/// <summary>
		/// any MdeBelegPositionReferenz - temporary parameter or readonly value.
		/// note: the value is saved as temporary (in memory), not in database
		/// </summary>
		/// <typeparam name="T">type must bee serilizable/deserializable in the wcf-service!</typeparam>
		/// <param name="name"></param>
		/// <param name="prm"></param>
		public void SetParameter<T>(string name, T prm)
		{
			// Overwrites an existing name, otherwise adds it.
			if (Parameters.ContainsKey(name))
				Parameters[name] = prm;
			else
				Parameters.Add(name, prm);
		}

		/// <summary>
		/// any MdeBelegPositionReferenz - temporary parameter or readonly value
		/// note: the value is saved as temporary (in memory), not in database
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="name"></param>
		/// <returns></returns>
		public T GetParameter<T>(string name)
		{
			// A missing name and a stored null both give default(T). Otherwise the cast needs the
			// stored type: an int stored and read as long throws InvalidCastException.
			if (Parameters.ContainsKey(name) && Parameters[name] == null)
				return default(T);
			else if (Parameters.ContainsKey(name))
				return (T)Parameters[name];
			else
				return default(T);
		}

		internal void SynchErrors()
		{
			// Turns the error collection into the text columns so that errors and warnings are
			// written with the row.
			MdeFehler = Errors.GetErrorsDescriptionSummary();
			MdeWarnungen = Errors.GetWarningsDescriptionSummary();
		}

		/// <summary>
		/// synch aenderungsnr and all unique keys and foreign keys in all children
		/// </summary>
		/// <returns></returns>
		public void UpdateKeys()
		{
			// Child ids are numbered from 1 in list order per collection, so removing or
			// reordering children renumbers the following ones.
			int id;

			// Chargen
			id = 0;
			foreach (var item in Chargen)
			{
				id += 1;
				item.Mandant = this.Mandant;
				item.MdeBelID = this.MdeBelID;
				item.MachineID = this.MachineID;
				item.SessionID = this.SessionID;
				item.MdeBelPosID = this.MdeBelPosID;
				item.ReferenzBelPosID = this.ReferenzBelPosID;
				item.ReferenzBelPosStID = this.ReferenzBelPosStID;

				item.AenderungsNr = this.AenderungsNr;
				item.MdeBelPosChID = id;

				foreach (var child in item.Analysen)
				{
					child.Mandant = this.Mandant;
					child.MdeBelID = this.MdeBelID;
					child.MachineID = this.MachineID;
					child.SessionID = this.SessionID;
					child.MdeBelPosID = this.MdeBelPosID;
					child.ReferenzBelPosID = this.ReferenzBelPosID;
					child.ReferenzBelPosStID = this.ReferenzBelPosStID;
					// Analyses take the new id of their lot, so this must follow the lot numbering
					// above.
					child.MdeBelPosChID = item.MdeBelPosChID;

					child.AenderungsNr = this.AenderungsNr;
				}
			}

			// Collies
			id = 0;
			foreach (var item in Collis)
			{
				id += 1;
				item.Mandant = this.Mandant;
				item.MdeBelID = this.MdeBelID;
				item.MachineID = this.MachineID;
				item.SessionID = this.SessionID;
				item.MdeBelPosID = this.MdeBelPosID;
				item.ReferenzBelPosID = this.ReferenzBelPosID;
				item.ReferenzBelPosStID = this.ReferenzBelPosStID;

				item.AenderungsNr = this.AenderungsNr;

				// Colli ids already above 0 are kept. Only 0 or negative ones get the list
				// position, e.g. ids 5 and 0 become 5 and 2.
				if (item.ReferenzColliID <= 0) item.ReferenzColliID = id;
			}

			// Serien
			id = 0;
			foreach (var item in Serien)
			{
				id += 1;
				item.Mandant = this.Mandant;
				item.MdeBelID = this.MdeBelID;
				item.MachineID = this.MachineID;
				item.SessionID = this.SessionID;
				item.MdeBelPosID = this.MdeBelPosID;
				item.ReferenzBelPosID = this.ReferenzBelPosID;
				item.ReferenzBelPosStID = this.ReferenzBelPosStID;

				// Serial ids are always renumbered, unlike colli ids.
				item.MdeBelPosSnID = id;
				item.AenderungsNr = this.AenderungsNr;
			}

			// Paletten
			id = 0;
			foreach (var pal in Paletten)
			{
				id += 1;
				pal.Mandant = this.Mandant;
				pal.MdeBelID = this.MdeBelID;
				pal.MachineID = this.MachineID;
				pal.SessionID = this.SessionID;
				pal.MdeBelPosID = this.MdeBelPosID;
				pal.ReferenzBelPosID = this.ReferenzBelPosID;
				pal.ReferenzBelPosStID = this.ReferenzBelPosStID;

				// Pallet ids are always renumbered, and the nested colli take the new pallet id.
				pal.MdeBelPosPalID = id;
				pal.AenderungsNr = this.AenderungsNr;

				int idColli = 0;
				foreach (var item in pal.Collies)
				{
					idColli += 1;
					item.Mandant = this.Mandant;
					item.MdeBelID = this.MdeBelID;
					item.MachineID = this.MachineID;
					item.SessionID = this.SessionID;
					item.MdeBelPosID = this.MdeBelPosID;
					item.ReferenzBelPosID = this.ReferenzBelPosID;
					item.ReferenzBelPosStID = this.ReferenzBelPosStID;

					item.MdeBelPosPalID = pal.MdeBelPosPalID;
					// As with the reference colli, a positive colli id is kept and only 0 or
					// negative ones get the position within the pallet.
					if (item.MdeBelPosPalColliID <= 0) item.MdeBelPosPalColliID = idColli;
					item.AenderungsNr = this.AenderungsNr;
				}
			}
		}
		#endregion
	}
}
