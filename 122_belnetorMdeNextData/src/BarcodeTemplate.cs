using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
	/// <summary>
	/// Describes one barcode field type and how its value is cut out of the scanned text.
	/// </summary>
	internal class BarcodeTemplate
	{
		/// <summary>
		/// Bezeichnung des Templates
		/// </summary>
		public string Name { get; set; }
		/// <summary>
		/// Identifikation des Typs
		/// </summary>
		public string AI { get; set; }
		/// <summary>
		/// Länge des Standard primären Barcodes
		/// </summary>
		public int Length { get; set; }
		/// <summary>
		/// Länge für angebrochen VE
		/// </summary>
		public int AnbruchLength { get; set; }
		/// <summary>
		/// Maximal Länge des Barcode 
		/// </summary>
		public int MaxLength { get; set; }
		/// <summary>
		/// Extract Funktion
		/// </summary>
		public string ExtractFormat { get; set; }
		/// <summary>
		/// Zustätzliche ExtractFunktion, wenn Das Format mehrfach vorkommen soll
		/// </summary>
		public string ExtractFormat2 { get; set; }
		/// <summary>
		/// Parse funktion die statt Extractformat verwendet werden soll
		/// </summary>
		internal Func<string, BarcodeTemplate, Dictionary<string, string>, string> ParseFunction { get; set; }

		/// <summary>
		/// Shallow copy; ParseFunction and strings are shared with the source.
		/// </summary>
		public BarcodeTemplate Clone()
		{
			return (BarcodeTemplate)this.MemberwiseClone();
		}
	}
}
