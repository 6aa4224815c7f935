namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Modes for handling reservations again when the same document is processed once more.
    /// </summary>
    internal enum MdeReservierungModes
    {
        /// <summary>
        /// Alte und neue Reservierungen löschen.
        /// </summary>
        MdeReservierungLoeschen = -1,

        /// <summary>
        /// Ohne Reservierunn verarbeiten.
        /// </summary>
        MdeOhneReservierung = 0,

        /// <summary>
        /// Erneute Reservierung ist zulässig:
        /// Erst werden alle alten Reservierungen gelöscht, dann neue Reservierungen angelegt.
        /// </summary>
        MdeErneuteReservierungZulaessig = 1,

        /// <summary>
        /// Erneute Reservierung ist NICHT zulässig:
        /// Es werden nur für neu hinzugekommene Teilmengen neue Reservierungen angelegt.
        /// </summary>
        MdeErneuteReservierungNichtZulaessig = 2,

        /// <summary>
        /// Erneute Reservierung ist gleich der Kommissionssollmenge:
        /// Ist diese Sollmenge der Teilmenge bereits reserviert, dann reservieren wir
        /// bezogen auf den Kommissionssollbeleg nichts neu. Die alten Reservierungen,
        /// die sich rnur auf den Kommissionssollbeleg beziehen, werden in dem Fall gelöscht.
        /// Ist diese Sollemenge der Teilmenge noch nicht reserviert, dann
        /// wird für diese TM reserviert.
        /// </summary>
        ModeErneuteReservierungTeilmengeMitSollbelegMenge = 3
    }
    
    /// <summary>
    /// How pallets are created and where their quantity comes from; stored as short.
    /// </summary>
    internal enum CreatePaletteMode : short
    {
        Keine                            = 0,
        MengeFromMdePosRef               = 1,
        /// <summary>
        /// Quantity taken from the master data.
        /// </summary>
        MengeFromStamm                   = 2,
        /// <summary>
        /// The captured quantity is the number of pallets.
        /// </summary>
        MengeIstAnzPaletten              = 3,
        /// <summary>
        /// Master-data quantity, or the reference quantity when the master quantity is 0.
        /// </summary>
        MengeFromStammIf0ThenMdePosRef   = 4
    }
}
