using System;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
	/// <summary>
	/// Hinweis: wird in SatzMDEBelegPositionReferenzPalColli gemappt
	/// CREATE TABLE [dbo].[abaMdeBelegPositionReferenzPalColli](
	/// 	[AenderungsNr] [int] NOT NULL,
	/// 	[Mandant] [smallint] NOT NULL,
	/// 	[MachineID] [nvarchar](128) NOT NULL,
	/// 	[SessionID] [int] NOT NULL,
	/// 	[MdeBelID] [bigint] NOT NULL,
	/// 	[MdeBelPosID] [int] NOT NULL,
	/// 	[MdeBelPosPalID] [int] NOT NULL,
	/// 	[MdeBelPosPalColliID] [int] NOT NULL,
	/// 	[ReferenzBelPosID] [int] NOT NULL,
	/// 	[Menge] [decimal](18, 4) NULL,
	/// 	[GRAI] [nvarchar](32) NULL,
	/// 	[ReferenzBelPosStID] [int] NOT NULL DEFAULT 0,
	///   [RowGuid] [uniqueidentifier] ROWGUIDCOL  NOT NULL DEFAULT (newsequentialid()),
	/// </summary>
	public class MdeBelegPositionReferenzPalColli
	{
		public int AenderungsNr { get; set; }
		public short Mandant { get; set; }
		public string MachineID { get; set; }
		public int SessionID { get; set; }
		public long MdeBelID { get; set; }
		public int MdeBelPosID { get; set; }
		public int MdeBelPosPalID { get; set; }
		public int MdeBelPosPalColliID { get; set; }
		public int ReferenzBelPosID { get; set; }
		public decimal? Menge { get; set; }
		public string GRAI { get; set; }
		public int ReferenzBelPosStID { get; set; }

		#region helper
		[SqlIgnoreProperty]
		public Guid RowGuid { get; set; }
		#endregion

		#region data methods
		/// <summary>
		/// The class holds only value fields and immutable strings, so the member-wise copy shares
		/// nothing that can change. Key columns are copied as well, and the owning reference's
		/// UpdateKeys reassigns them.
		/// </summary>
		internal MdeBelegPositionReferenzPalColli Clone()
		{
			return (MdeBelegPositionReferenzPalColli)this.MemberwiseClone();
		}

		#endregion

	}
}
