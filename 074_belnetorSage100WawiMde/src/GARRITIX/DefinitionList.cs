/*
 * Maps a list id to a definition name using its enum member name.
 */
namespace belnetor.Sage100.Wawi.Mde.GARRITIX
{
    public static class DefinitionList
    {
        public static string GetDefinitionName(MdeGarritixListId listId) { return listId.ToString(); }
    }
}
