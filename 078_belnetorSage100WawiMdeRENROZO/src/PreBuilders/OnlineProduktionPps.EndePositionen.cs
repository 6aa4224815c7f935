namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
	using belnetor.Mde;
	using belnetor.Sage100.Wawi.Mde.Builders;

	public partial class OnlineProduktionPps
	{
		/// <summary>
		/// The hand-held closes an online production with an end line (3002), a copy of the start line without
		/// sub-positions (MdeNext FinishPpsOnlineBeleg): it books nothing, so it leaves the document before the
		/// positions become production orders.
		/// </summary>
		private static void PrepareMdePositionenToOnlineProduktion(MdeBuildBase mdeBuilder)
		{
			mdeBuilder.VorbereiteterBeleg.Positionen.RemoveAll(p => p.PosType == MdePositionsType.OnlineProduktionEnde);
		}
	}
}
