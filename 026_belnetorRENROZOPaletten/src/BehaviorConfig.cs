namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Settings of one pallet operation that PalettenManagerBase carries (PushBehaviorConfig/PopBehaviorConfig);
    /// the callers in the pallet handler folders add what they read.
    /// </summary>
    public class BehaviorConfig
    {
    }
}
