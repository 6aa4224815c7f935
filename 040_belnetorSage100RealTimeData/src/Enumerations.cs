namespace belnetor.Sage100.RealTimeData
{
    public class Enumerations : Renlarex.Shared.RealTimeData.Common.Enumerations
    {
        /// <summary>
        /// Container states, kept separate from the SDK's DataContainerState.
        /// </summary>
        public enum State
        {
            Undefined,
            New,
            Existing,
            ReadOnly,
            Deleted
        }
    }
}
