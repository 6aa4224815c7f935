using belnetor.Shared;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;

namespace belnetor.Mde
{
	/// <summary>
	/// Hinweis: wird in SatzMDEBelegPositionReferenzPal gemappt
	/// CREATE TABLE [dbo].[abaMdeBelegPositionReferenzPal](
	/// 	[AenderungsNr] [int] NOT NULL,
	/// 	[Mandant] [smallint] NOT NULL,
	/// 	[MachineID] [nvarchar](128) NOT NULL,
	/// 	[SessionID] [int] NOT NULL,
	/// 	[MdeBelID] [bigint] NOT NULL,
	/// 	[MdeBelPosID] [int] NOT NULL,
	/// 	[MdeBelPosPalID] [int] NOT NULL,
	/// 	[ReferenzBelPosID] [int] NOT NULL,
	/// 	[Versandeinheit] [bigint] DEFAULT 0,
	/// 	[Belegjahr] [smallint] DEFAULT 0,
	/// 	[StID] [int] DEFAULT 0,
	/// 	[ReferenzStID] [int] DEFAULT 0,
	/// 	[Menge] [decimal](18, 4) NULL,
	/// 	[MengeBasis] [decimal](18, 4) NULL,
	/// 	[MdeFehler] [nvarchar](2000) NULL,
	/// 	[MdeWarnungen] [nvarchar](2000) NULL,
	/// 	[GescanntMitVersandeinheit] [bigint] NULL,
	/// 	[GescanntMitBelegJahr] [smallint] NULL,
	/// 	[ReferenzBelPosStID] [int] NOT NULL DEFAULT 0,
	///   [RowGuid] [uniqueidentifier] ROWGUIDCOL  NOT NULL DEFAULT (newsequentialid()),
	/// </summary>
	public class MdeBelegPositionReferenzPal : UserDefinedFieldEntityBase
	{
		/// <summary>
		/// Fixed class name that this entity reports to UserDefinedFieldEntityBase.
		/// </summary>
		public override string UserDefinedFieldsClassName
		{
			get
			{
				return "MDE-BelegpositionPalette";
			}
		}
		public int AenderungsNr { get; set; }
		public short Mandant { get; set; }
		public string MachineID { get; set; }
		public int SessionID { get; set; }
		public long MdeBelID { get; set; }
		public int MdeBelPosID { get; set; }
		public int MdeBelPosPalID { get; set; }
		public int ReferenzBelPosID { get; set; }
		public long Versandeinheit { get; set; }
		public short Belegjahr { get; set; }
		public int StID { get; set; }
		public int ReferenzStID { get; set; }
		public decimal? Menge { get; set; }
		public decimal? MengeBasis { get; set; }
		public string MdeFehler { get; set; }
		public string MdeWarnungen { get; set; }
		public long? GescanntMitVersandeinheit { get; set; }
		public short? GescanntMitBelegJahr { get; set; }
		public int ReferenzBelPosStID { get; set; }

		#region  helper
		[SqlIgnoreProperty]
		public Guid RowGuid { get; set; }

		public decimal Bruttogewicht { get; set; }
		public decimal Nettogewicht { get; set; }
		public decimal Taragewicht { get; set; }
		public decimal Laenge { get; set; }
		public decimal Breite { get; set; }
		public decimal Hoehe { get; set; }
		public int AnzahlLagen { get; set; }
		public int AnzahlIEKartonProLage { get; set; }
		public string BatchId { get; set; }
		[SqlIgnoreProperty]
		public MengePositionItem MengePosition { get; set; }
		[SqlIgnoreProperty]
		public List<MdeBelegPositionReferenzPalColli> Collies { get; set; } = new List<MdeBelegPositionReferenzPalColli>();
		[SqlIgnoreProperty]
		public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();

		/// <summary>
		/// Adds the value under name or overwrites it. The value is held only in memory.
		/// </summary>
		public void SetParameter<T>(string name, T prm)
		{
			if (Parameters.ContainsKey(name))
				Parameters[name] = prm;
			else
				Parameters.Add(name, prm);
		}

		/// <summary>
		/// A missing name and a stored null both give default(T). A stored value of another type
		/// throws InvalidCastException.
		/// </summary>
		public T GetParameter<T>(string name)
		{
			if (Parameters.ContainsKey(name) && Parameters[name] == null)
				return default(T);
			else if (Parameters.ContainsKey(name))
				return (T)Parameters[name];
			else
				return default(T);
		}
		#endregion

		#region Data Methods
		/// <summary>
		/// The copy gets an empty Parameters dictionary and its own Collies list of copied items.
		/// MengePosition is a reference, so it stays shared with the original.
		/// </summary>
		internal MdeBelegPositionReferenzPal Clone()
		{
			var clone = (MdeBelegPositionReferenzPal)this.MemberwiseClone();
			clone.Parameters = new Dictionary<string, object>();
			clone.Collies = new List<MdeBelegPositionReferenzPalColli>();
			foreach (var item in Collies)
				clone.Collies.Add(item.Clone());
			return clone;
		}
		#endregion
	}
}
