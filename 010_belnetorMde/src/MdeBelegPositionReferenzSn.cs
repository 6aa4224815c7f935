using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde
{
	/// <summary>
	/// Hinweis: wird in SatzMDEBelegPositionReferenzSn gemappt
	/// CREATE TABLE [dbo].[abaMdeBelegPositionReferenzSn](
	/// 	[AenderungsNr] [int] NOT NULL,
	/// 	[Mandant] [smallint] NOT NULL,
	/// 	[MachineID] [nvarchar](128) NOT NULL,
	/// 	[SessionID] [int] NOT NULL,
	/// 	[MdeBelID] [bigint] NOT NULL,
	/// 	[MdeBelPosID] [int] NOT NULL,
	/// 	[MdeBelPosSnID] [int] NOT NULL,
	/// 	[ReferenzBelPosID] [int] NOT NULL,
	/// 	[Seriennummer] [nvarchar](128) NOT NULL,
	/// 	[SerienNrExtern] [nvarchar](128) NULL,
	/// 	[MdeFehler] [nvarchar](2000) NULL,
	/// 	[MdeWarnungen] [nvarchar](2000) NULL,
	/// 	[Verfallsdatum] [datetime] NULL,
	/// 	[Charge] [nvarchar](64) NULL,
	/// 	[Tag] [nvarchar](64) NULL,
	/// 	[ReferenzBelPosStID] [int] NOT NULL DEFAULT 0,
	///   [RowGuid] [uniqueidentifier] ROWGUIDCOL  NOT NULL DEFAULT (newsequentialid()),
	/// </summary>
	public class MdeBelegPositionReferenzSn
	{
		public int AenderungsNr { get; set; }
		public short Mandant { get; set; }
		public string MachineID { get; set; }
		public int SessionID { get; set; }
		public long MdeBelID { get; set; }
		public int MdeBelPosID { get; set; }
		public int MdeBelPosSnID { get; set; }
		public int ReferenzBelPosID { get; set; }
		public string Seriennummer { get; set; }
		public string SerienNrExtern { get; set; }
		public string MdeFehler { get; set; }
		public string MdeWarnungen { get; set; }
		public DateTime? Verfallsdatum { get; set; }
		public string Charge { get; set; }
		public string Tag { get; set; }
		public int ReferenzBelPosStID { get; set; }

		#region helper
		/// <summary>
		/// gibt an, ob die Seriennummer im MDE definiert ist
		/// </summary>
		[SqlIgnoreProperty]
		public bool SeriennummerDefined
		{
			get
			{
				// Same rule as for Chargen: empty, whitespace-only, or containing "<automatisch"
				// in any case means not defined.
				return !string.IsNullOrWhiteSpace(Seriennummer) && !Seriennummer.ToLower().Contains("<automatisch".ToLower());
			}
		}

		[SqlIgnoreProperty]
		public DateTime? ErstelltDatum { get; set; }

		[SqlIgnoreProperty]
		public MdeBelegPositionReferenz Parent { get; set; }

		[SqlIgnoreProperty]
		public Guid RowGuid { get; set; }

		#endregion

		/// <summary>
		/// any MdeBelegPositionReferenzSn - temporary parameter or readonly value.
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
		/// any MdeBelegPositionReferenzSn - temporary parameter or readonly value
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
	/// Parent is taken only from the argument, so a call without one leaves the copy with no
	/// Parent.
	/// </summary>
	internal MdeBelegPositionReferenzSn Clone(MdeBelegPositionReferenz parent = null)
		{
			var clone = (MdeBelegPositionReferenzSn)this.MemberwiseClone();

			clone.Parent = parent;
			clone.Parameters = new Dictionary<string, object>(this.Parameters);

			return clone;
		}
	}
}
