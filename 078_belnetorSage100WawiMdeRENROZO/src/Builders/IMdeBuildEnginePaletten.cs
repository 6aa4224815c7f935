using System;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
	/// <summary>
	/// Interface for BuildEngine using palettes.
	/// </summary>
	public interface IMdeBuildEnginePaletten : IMdeBuildEngine, IDisposable
	{
		/// <summary>
		/// Gets/Sets the PalettenManager instance.
		/// </summary>
		PalettenManager PalettenManager { get; set; }
	}
}
