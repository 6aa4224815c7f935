using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;


#region ReSharper
// ReSharper disable UnusedParameter.Local
// ReSharper disable UnusedParameter.Global
// ReSharper disable UnusedMember.Global
#endregion

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    /// <summary>
    /// Workflow-Handler für die Referenzumwandlung.
    /// </summary>
    public class KonsiGarritixHandlerBelegTransform : KonsiGarritixHandlerBase
    {
        #region Schnittstelle

        /// <summary>
        /// Übernommene Position
        /// </summary>
        protected BelegPosition BelegPositionToTransform { get; }

        #endregion

        #region Konstruktoren

        /// <summary>
        /// Konstruktor für bauen ohne Parameter
        /// </summary>
        public KonsiGarritixHandlerBelegTransform()
        {
            #region Tracelog
            TraceLog.Logger.Information($"KonsiLager: Neue BuildEngine-Instanz ('{GetType().Name}')");
            #endregion
        }

        /// <summary>
        /// Konstruktor for Technischer workflow.
        /// </summary>
        /// <param name="positionToTransform">Übernommene Position</param>
        public KonsiGarritixHandlerBelegTransform(BelegPosition positionToTransform) : this()
        {
            BelegPositionToTransform = positionToTransform;
        }
        #endregion

        /// <summary>
        /// No extra steps for the reference transformation; the base class guards still apply.
        /// </summary>
        protected override void Preparing()
        {
        }

        protected override void Prepared()
        {
        }

        protected override void Executing()
        {
        }

        protected override void Executed()
        {
        }

        /// <inheritdoc />
        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
        }
    }
}
