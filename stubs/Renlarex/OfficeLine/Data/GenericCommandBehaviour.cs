// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Data.GenericCommandBehaviour: what kind of statement a generic
// command is (173 marks an insert); the stand-in runs every kind alike.
namespace Renlarex.OfficeLine.Data
{
    public enum GenericCommandBehaviour
    {
        BehaviourDefault = 0,
        BehaviourInsertCommand = 1
    }
}
