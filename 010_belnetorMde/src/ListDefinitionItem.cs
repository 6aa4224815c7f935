/*
 * Header of a list definition: its caption, source table and optional WHERE clause, plus the
 * loaded fields and row data, which are not part of the SQL mapping.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using System.Collections.Generic;

namespace belnetor.Mde
{
	public class ListDefinitionItem
	{
		public short ID { get; set; }
		public short LISTID { get; set; }
		public string Caption { get; set; }
		public string Table { get; set; }
		public string Clause { get; set; }

		[SqlIgnoreProperty]
		public List<ListDefinitionFieldItem> Fields { get; set; } = new List<ListDefinitionFieldItem>();

		[SqlIgnoreProperty]
		public List<Dictionary<string, object>> Data { get; set; }

		/// <summary>
		/// Berechnung Breite der Felder in Prozent (max. Bildschirmbreite)
		/// </summary>
		public void CalcProcentWidth()
		{
			int totalWidth = 0;

			foreach (var field in this.Fields)
			{
				// Null widths count as 0 in the total.
				totalWidth = totalWidth + field.ColumnWidth.GetValueOrDefault();
			}

			foreach (var field in this.Fields)
			{
				if (totalWidth == 0)
				{
					// With all widths zero or null, each field gets an equal integer share, e.g. 3
					// fields get 33 each.
					field.ColumnWidthInProcent = 100 / this.Fields.Count;
				}
				else
				{
					// Multiplying before dividing keeps small widths from truncating to 0. Widths
					// 100, 50, 50 give 50, 25, 25, but 1, 1, 1 give 33 each, so the shares can sum
					// to less than 100.
					field.ColumnWidthInProcent = field.ColumnWidth.GetValueOrDefault() * 100 / totalWidth;
				}
			}
		}
	}
}
