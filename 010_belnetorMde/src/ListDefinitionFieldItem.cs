/*
 * Holds one column of a list definition as read from abaMdeBrowserFields, plus display values
 * (HTML colour, previous value, percentage width) that SqlIgnoreProperty keeps out of the SQL
 * mapping.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using System.Drawing;

namespace belnetor.Mde
{
	public class ListDefinitionFieldItem
	{
		private string _farbeHtml;
		public short ID { get; set; }
		public short LISTID { get; set; }
		public short INDEX { get; set; }

		public string Caption { get; set; }

		public string FieldName { get; set; }
		public int? ColumnWidth { get; set; }
		public int? Alignment { get; set; }
		public int? HotValid { get; set; }
		public ListFieldTyp? Datatype { get; set; }
		public bool HideDublicate { get; set; }
		public Bedingung? FarbeBedingung { get; set; }
		public string FarbeWert { get; set; }
		public int? FarbeId { get; set; }

		[SqlIgnoreProperty]
		public string FarbeHtml
		{
			get
			{
				// The first computed colour is cached, so changing FarbeId later does not change
				// FarbeHtml.
				if (!string.IsNullOrEmpty(_farbeHtml))
					return _farbeHtml;

				// FarbeId is read as an OLE colour value, and null counts as 0.
				Color c = ColorTranslator.FromOle(FarbeId.GetValueOrDefault());
				_farbeHtml = ColorTranslator.ToHtml(c);
				return _farbeHtml;
			}
		}

		[SqlIgnoreProperty]
		public string PrevValue { get; set; }

		[SqlIgnoreProperty]
		public int ColumnWidthInProcent { get; internal set; }
	}
}
