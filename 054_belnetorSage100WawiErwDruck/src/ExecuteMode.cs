/*
 * Names the action being carried out, with zero meaning no action.
 */
namespace belnetor.Sage100.Wawi.ErwDruck
{
    public enum ExecuteMode
    {
        None = 0,
        Print = 1,
        Export = 2,
        Email = 3,
    }
}
