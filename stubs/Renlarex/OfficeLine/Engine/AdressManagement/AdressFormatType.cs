// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Engine.AdressManagement.AdressFormatType: the layout
// AdressFormatter.Format is asked for (015 passes Adress, the plain postal address).
namespace Renlarex.OfficeLine.Engine.AdressManagement
{
    public enum AdressFormatType : short
    {
        Adress = 0
    }
}
