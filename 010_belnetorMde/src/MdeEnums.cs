namespace belnetor.Mde
{
    /// <summary>
    /// Backed by short, so every value must fit in a short.
    /// </summary>
    public enum BerichtMdeProtokollDruckModus : short
    {
        None = 0,
        IstBeleg = 1,
        VorbereiteterBeleg = 2,
        IstBelegZielbelegDrucken = 3,
        VorbereiteterBelegZielbelegDrucken = 4,
        // names of 074 (MdeBuildBase.Printing): no print / the captured document / the captured document when
        // the target is printed / the prepared document when the target is printed
        KeinDruck = None,
        VerarbeitungDruck = IstBeleg,
        ZielbelegDruck = IstBelegZielbelegDrucken,
        ZielbelegDruckMitKeinemOderHandeingabeBeleg = VorbereiteterBelegZielbelegDrucken,
    }

    public enum Bedingung
    {
        /// <summary>
        /// Undefined is 0, so it is also default(Bedingung).
        /// </summary>
        Undefined = 0,
        MoreThan = 1,
        LessThan = 2,
        Equal = 3,
        UnEqual = 4,
    }
}
