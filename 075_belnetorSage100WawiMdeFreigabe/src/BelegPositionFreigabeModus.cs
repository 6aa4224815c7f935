namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
    /// <summary>
    /// Chooses whether every document position or only the selected positions are released.
    /// </summary>
    public enum BelegPositionFreigabeModus
        : short
    {
        AlleBelegPositionen = 0,
        SelektierteBelegPositionen = 1,
        // names of the release macros (077) and the release tasks (006)
        KompletteBelege = AlleBelegPositionen,
        MitPositionen = SelektierteBelegPositionen
    }
}
