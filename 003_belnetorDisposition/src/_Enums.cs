using System;

namespace belnetor.Disposition
{
    /// <summary>
    /// WBZ/QSZ Berücksichtigung
    /// </summary>
    public enum BeruecksichtigungWbzQsz : short
    {
        /// <summary>
        /// Kein WBZ/QSZ berücksichtigen
        /// </summary>
        Nix = 0,
        /// <summary>
        /// WBZ berücksichtigen
        /// </summary>
        WBZ = 1,
        /// <summary>
        /// QSZ berücksichtigen
        /// </summary>
        QSZ = 2,
        /// <summary>
        /// WBZ und QSZ berücksichtigen
        /// </summary>
        WBZQSZ = 3,
    }

    /// <summary>
    /// Terminierungstyp
    /// </summary>
    public enum TerminierungNachWBZ
    {
        /// <summary>
        /// Keine Berücksichtigung
        /// </summary>
        KeineBeruecksichtigung = 0,
        /// <summary>
        /// ArtikelWBZ berücksichtigen
        /// </summary>
        ArtikelWBZ = 1,
        /// <summary>
        /// Benutzerdefinierten WBZ berücksichtigen
        /// </summary>
        BenutzerDefWbz = 2,
        /// <summary>
        /// WBZ nach Verfügbarkeit (bit property set: -1)
        /// </summary>
        WBZNachVerfuegbarkeit = -1
    }



    /// <summary>
    /// Resultat
    /// </summary>
    public enum DisponierenResultTyp
    {
        /// <summary>
        /// Rahmenvertrag
        /// </summary>
        Rehmenvertrag = 0,
        /// <summary>
        /// Fertigungsauftrag
        /// </summary>
        Fertigungsauftrag = 1,
        /// <summary>
        /// Lieferant Stapel
        /// </summary>
        Dispostapel = 2,
        /// <summary>
        /// Lieferant 
        /// </summary>
        Bestellung = 3,
        /// <summary>
        /// Kunde Verkaufsbeleg
        /// </summary>
        Verkaufsbeleg = 4,
    }

   

    /// <summary>
    /// Ressourcenliste Darstellungsmodus
    /// </summary>
    public enum RessListeSwitchMode
    {
        /// <summary>
        /// Datum
        /// </summary>
        Date = 0,
        /// <summary>
        /// Ressourcenauslastung
        /// </summary>
        RessExhaustion = 1
    }

    /// <summary>
    /// Flag values are powers of two so they can be combined, e.g. CodeProd | CodeForeign = 3.
    /// </summary>
    [Flags]
    internal enum TrackCodes
    {
        None = 0,
        CodeProd = 1,
        CodeForeign = 2,
        CodeForeignLongTerm = 4,
    }
}
