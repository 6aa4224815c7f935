namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Status der Wareneinsatzdaten einer Charge
    /// </summary>
    public enum WareneinsatzChargeStatus : short
    {
        /// <summary>
        /// The batch's hierarchy must still be built.
        /// </summary>
        HierarchyRefresh = 0,


        /// <summary>
        /// The batch's hierarchy has been built.
        /// </summary>
        HierarchyDone = 1
    }
}
