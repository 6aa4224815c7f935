namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData
{
    ///<summary>Constants defined in AppDesigner</summary>
    public class AppDesignerConstants
    {
        ///<summary>Constants defined in AppDesigner</summary>
        public AppDesignerConstants()
        {
        }
    }
}
