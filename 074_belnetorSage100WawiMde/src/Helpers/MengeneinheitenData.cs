using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>The configured quantity units (abaMengeneinheiten); null for a unit not configured.</summary>
    public static class MengeneinheitenData
    {
        public static MengeneinheitItem Get(Mandant man, string me)
            => man.MainDevice.QueryFirstOrDefault<MengeneinheitItem>("select * from abaMengeneinheiten where ME = @me", new { me });
    }
}
