/*
 * Defines the tare mode enum, written to XML as the digits 0 to 3, and constants shared by the
 * scale module.
 */
using System;
using System.Xml.Serialization;

namespace belnetor.Sage100.Wawi.Waage;

[Serializable]
public enum TareMode
{
    /// <summary>
    /// Auto, Field and Terminal take the implicit values 1, 2 and 3, matching their XML names.
    /// </summary>
    [XmlEnum("0")] Undefined = 0,
    [XmlEnum("1")] Auto,
    [XmlEnum("2")] Field,
    [XmlEnum("3")] Terminal
}

public static class WaageConstants
{
    public const int WaageCommunicationAttempts = 3;

    public struct GarritixPrpoerties
    {
        public const string WaageChargeVerpackungVOrderList = @"belnetorWaageChargeVerpackungVOrderList";
        public const string WaageChargeVerpackungVStatistikList = @"belnetorWaageChargeVerpackungVStatistikList";
    }
}
