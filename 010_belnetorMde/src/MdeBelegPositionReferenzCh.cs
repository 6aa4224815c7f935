using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde
{
	/// <summary>
	/// Hinweis: wird in SatzMDEBelegPositionReferenzCh gemappt
	/// CREATE TABLE [dbo].[abaMdeBelegPositionReferenzCh](
	/// 	[AenderungsNr] [int] NOT NULL,
	/// 	[Mandant] [smallint] NOT NULL,
	/// 	[MachineID] [nvarchar](128) NOT NULL,
	/// 	[SessionID] [int] NOT NULL,
	/// 	[MdeBelID] [bigint] NOT NULL,
	/// 	[MdeBelPosID] [int] NOT NULL,
	/// 	[MdeBelPosChID] [int] NOT NULL,
	/// 	[ReferenzBelPosID] [int] NOT NULL,
	/// 	[Charge] [nvarchar](64) NOT NULL,
	/// 	[ChargeExtern] [nvarchar](64) NULL,
	/// 	[Menge] [decimal](18, 4) NULL,
	/// 	[MdeFehler] [nvarchar](2000) NULL,
	/// 	[MdeWarnungen] [nvarchar](2000) NULL,
	/// 	[Verfallsdatum] [datetime] NULL,
	/// 	[ReferenzBelPosStID] [int] NOT NULL DEFAULT 0,
	///   [RowGuid] [uniqueidentifier] ROWGUIDCOL  NOT NULL DEFAULT (newsequentialid()),
	/// 
	/// </summary>
	public class MdeBelegPositionReferenzCh
	{
		public int AenderungsNr { get; set; }
		public short Mandant { get; set; }
		public string MachineID { get; set; }
		public int SessionID { get; set; }
		public long MdeBelID { get; set; }
		public int MdeBelPosID { get; set; }
		public int MdeBelPosChID { get; set; }
		public int ReferenzBelPosID { get; set; }
		public string Charge { get; set; }
		public string ChargeExtern { get; set; }
		public decimal? Menge { get; set; }
		public string MdeFehler { get; set; }
		public string MdeWarnungen { get; set; }
		public DateTime? Verfallsdatum { get; set; }
		public int ReferenzBelPosStID { get; set; }

		#region helper
		/// <summary>
		/// gibt an, dass eine Charge für die Position im MDE definiert ist
		/// </summary>
		[SqlIgnoreProperty]
		public bool ChargeDefined
		{
			get
			{
				// Empty, whitespace-only and any value containing "<automatisch" in any case count
				// as not defined, e.g. "<Automatisch>" gives false.
				return !string.IsNullOrWhiteSpace(Charge) && !Charge.ToLower().Contains("<automatisch".ToLower());
			}
		}

		[SqlIgnoreProperty]
		public DateTime? ErstelltDatum { get; set; }

		[SqlIgnoreProperty]
		public Guid RowGuid { get; set; }

		[SqlIgnoreProperty]
		public List<MdeBelegPositionReferenzChAnalyse> Analysen { get; set; } = new List<MdeBelegPositionReferenzChAnalyse>();

		[SqlIgnoreProperty]
		public MdeBelegPositionReferenz Parent { get; set; }

		#endregion

		/// <summary>
		/// any MdeBelegPositionReferenzCh - temporary parameter or readonly value.
		/// note: the value is saved as temporary (in memory), not in database
		/// </summary>
		/// <typeparam name="T">type must bee serilizable/deserializable in the wcf-service!</typeparam>
		/// <param name="name"></param>
		/// <param name="prm"></param>
		public void SetParameter<T>(string name, T prm)
		{
			// Adds the value under name or overwrites it. The value is held only in memory.
			if (Parameters.ContainsKey(name))
				Parameters[name] = prm;
			else
				Parameters.Add(name, prm);
		}

		/// <summary>
		/// any MdeBelegPositionReferenzCh - temporary parameter or readonly value
		/// note: the value is saved as temporary (in memory), not in database
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="name"></param>
		/// <returns></returns>
		public T GetParameter<T>(string name)
		{
			// A missing name and a stored null both give default(T). A stored value of another
			// type throws InvalidCastException.
			if (Parameters.ContainsKey(name) && Parameters[name] == null)
				return default(T);
			else if (Parameters.ContainsKey(name))
				return (T)Parameters[name];
			else
				return default(T);
		}

		[SqlIgnoreProperty]
		public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();

		/// <summary>
		/// Analysen are copied one by one into a new list, so the copy can change them
		/// independently. Parent is taken only from the argument, so a call without one leaves the
		/// copy with no Parent.
		/// </summary>
		internal MdeBelegPositionReferenzCh Clone(MdeBelegPositionReferenz parent = null)
		{
			var clone = (MdeBelegPositionReferenzCh)this.MemberwiseClone();
			clone.Analysen = new List<MdeBelegPositionReferenzChAnalyse>();
			clone.Parameters = new Dictionary<string, object>(Parameters);
			clone.Parent = parent;
			foreach (var item in Analysen)
				clone.Analysen.Add(item.Clone());
			return clone;
		}
	}
}
