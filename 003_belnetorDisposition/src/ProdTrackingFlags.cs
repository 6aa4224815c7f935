using System;

namespace belnetor.Disposition
{
    /// <summary>
    /// Bits of the run's configuration (DisModel.Execute "what"): a set bit keeps production resp.
    /// purchase articles in the planning.
    /// </summary>
    [Flags]
    public enum ProdTrackingFlags
    {
        None = 0,
        WithoutLoseSetzenFert = 2,
        WithoutLoseSetzenBest = 4,
    }

    /// <summary>
    /// Bit of the same configuration: framework-contract figures stay synchronised.
    /// </summary>
    [Flags]
    public enum abaConfigValuesProduktivitaetsTracking
    {
        None = 0,
        SynchronisiereMitRV = 8,
    }
}
