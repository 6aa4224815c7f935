// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.USysSecurityUserItem: a user of the ERP (row of USysSecurityUser).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class USysSecurityUserItem
    {
        public string UserName { get; set; }
        public string Name { get; set; }
        public string EMailValue { get; set; }
        public string DescriptionValue { get; set; }
    }
}
