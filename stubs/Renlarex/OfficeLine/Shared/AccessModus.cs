// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Shared.AccessModus: how a message reaches the user.
namespace Renlarex.OfficeLine.Shared
{
    public enum AccessModus
    {
        Message = 0,
        UserQuestion = 1
    }
}
