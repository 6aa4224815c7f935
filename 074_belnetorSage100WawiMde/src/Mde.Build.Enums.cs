using System;

namespace belnetor.Sage100.Wawi.Mde
{
    public enum MdeResultTyp {
        VK=1,
        EK=2,
        PPSRueckmeldung=3,
        LagerJob=4,
        KommBeleg=5,
        Lagerbuchung=6,
        // names of the picking builder (MdeBuildAbf)
        ResultTypBelegVk=VK,
        ResultTypBelegEk=EK
    }

    /// <summary>
    /// Persisted as Int16; the numeric values must stay stable.
    /// </summary>
    public enum AbfBelegFreigabeMengeModus : Int16
    {
        FreigabemengenVorgangsstatistik = 0,
        FreigabemengenKomplettenBeleg = 1,
        FreigabemengenQuellbelegart = 2,
        // names of the VB MDE release (015): stock from the process statistics, the whole quantity, less the follow-up documents
        BelnetorLagerbestand = FreigabemengenVorgangsstatistik,
        Artikelmenge_Beleg = FreigabemengenKomplettenBeleg,
        Posmenge_MengeFreigabe = FreigabemengenQuellbelegart

    }

    public enum FaBeendenMode : Int16
    {
        None = 0,
        ImmerBeenden = 1,
        /// <summary>
        /// Negative value kept next to ImmerBeenden for backward compatibility; code that checks
        /// for ImmerBeenden must handle both values.
        /// </summary>
        ImmerBeendenBackCompability = -1,
        BeendenFaIstmengeGroesserGleichFaSollmenge = 2,
        /// <summary>
        /// Like 2, but also checks the order positions.
        /// </summary>
        BeendenFaIstmengeGroesserGleichFaSollmengeInklFaPosCheck = 3,
        // modes of 074 (MdeBuildPpsGfm) that set the order's status instead of ending it
        SetStatusOffen = 4,
        SetStatusZuLagerlegen = 5
    }
}

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public enum KorrekturMode : Int16
    {
        PalettenBestandKomplett = 0,
        LagerBestandKomplett = 1,
        NurNveMengeAendern = 2
    }

    public enum ZielBelegDruckenModus
    {
        Kein=0,
        DruckDelegierenBeiUnverarbeiteteBelege=1,
        /// <summary>
        /// Negative counterpart kept for backward compatibility next to value 1.
        /// </summary>
        DruckDelegierenBeiUnverarbeiteteBelegeBackCompability=-1,
        Drucken=2
    }
}
