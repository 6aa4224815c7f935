/*
 * Row model for abaWaageSendCommand, filled by WaageCommandData.Get and identified by ID when a
 * row is marked as processed.
 */
using System;

namespace belnetor.Sage100.Wawi.Waage
{
    /// <summary>
    /// Datenklasse für abaWaageSendCommand
    /// </summary>
    public class WaageCommandItem
    {
        #region Properties

        public int ID { get; set; }
        public short? Mandant { get; set; }
        public int? BelId { get; set; }
        public int? WaageId { get; set; }
        public string WaageCommand { get; set; }
        public DateTime VerarbeitetAm { get; set; }

        #endregion
    }
}
