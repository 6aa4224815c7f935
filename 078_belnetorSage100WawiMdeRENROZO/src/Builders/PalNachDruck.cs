using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
	/// <summary>
	/// Summary description for PalNachDruck.
	/// </summary>
	public class PalNachDruck : MdeBuildBase, IMdeBuildEnginePaletten
	{
		#region Properties

		/// <summary>
		/// Der Palettenmanager.
		/// </summary>
		public PalettenManager PalettenManager { get; set; }

		#endregion

		#region Initialize
		/// <summary>
		/// Initialisiert den Build Vorgang.
		/// </summary>
		/// <param name="man">Der Mandant.</param>
		/// <param name="belegjahr">Der Belegjahr.</param>
		/// <param name="mdeBeleg">Der Mde Beleg.</param>
		/// <param name="errors">Die Errors.</param>
		/// <param name="autoVerarbeiten">Auto Verarbeiten status.</param>
		public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
		{
			base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
			PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
		}
		#endregion

		#region Vor der Ausführung
		/// <summary>
		/// Methode wird vor der Ausführung aufgerufen.
		/// </summary>
		protected override void Preparing()
		{
			// Collects the target pallets whose labels are to be reprinted by Printing.
			foreach (var palRef in VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen).SelectMany(r => r.Paletten))
			{
				var zielPal = palRef.Palette();
				// References without a pallet are skipped; later pallets are still collected.
				if (zielPal == null)
					continue;

				// Checking first keeps each pallet in the list only once.
				if (!PalettenManager.ZielPaletten.Contains(zielPal.CollectionKey))
					PalettenManager.ZielPaletten.Add(zielPal.CollectionKey);
			}
		}
		#endregion

		#region Drucken
		/// <summary>
		/// Druckt die Belege, falls notwendig
		/// </summary>
		protected override void Printing()
		{
			base.Printing();

			PalettenPrintEngine.PalettenPrint(Mandant, this);
		}
		#endregion
	}
}
