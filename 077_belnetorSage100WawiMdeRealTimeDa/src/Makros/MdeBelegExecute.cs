/*
 * Processes one MDE document on demand and hands its result back to the caller. The four
 * underscore parameters form an MdeBelegKey, which VerarbeitungMdeBelegeJob.ProcessMdeBeleg runs.
 * The record is then reloaded to read the status the job left behind. A non-zero status is raised
 * as an error, so the catch block cancels with its text. IstSammelbeleg documents, and document
 * types flagged neither IstEKBeleg nor IstVKBeleg, return the parameters untouched. All others get
 * _Erfassungsart, _BelIdELBELOR and _BelegnummerELBELOR added as output parameters.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Jobs;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    /// <summary>
    /// gets record from gridview
    /// </summary>
    public class MdeBelegExecute : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeBelegExecute"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // get items
                if (!parameters.Any(p => p.Name == "_MdeBelId"))
                    throw new ArgumentNullException("_MdeBelId");
                // All four key parameters must exist before anything is processed; a missing one
                // cancels before the job is created.
                if (!parameters.Any(p => p.Name == "_SessionId"))
                    throw new ArgumentNullException("_SessionId");
                if (!parameters.Any(p => p.Name == "_MachineId"))
                    throw new ArgumentNullException("_MachineId");
                if (!parameters.Any(p => p.Name == "_MdeBelegkennzeichen"))
                    throw new ArgumentNullException("_MdeBelegkennzeichen");

                // long.Parse throws FormatException on a non-numeric _MdeBelId, which ends in the
                // catch block. The key gets no TableMode.
                var key = new MdeBelegKey
                {
                    MachineID = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_MachineId").Value,
                    MdeBelegkennzeichen = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_MdeBelegkennzeichen").Value,
                    MdeBelID = long.Parse(((DataContainerSet<NamedParameter>)parameters).TryGetItem("_MdeBelId").Value),
                    SessionID = Renlarex.Core.Tools.ConversionHelper.ToInt32(((DataContainerSet<NamedParameter>)parameters).TryGetItem("_SessionId").Value)
                };

                var job = new VerarbeitungMdeBelegeJob(Mandant);

                job.ProcessMdeBeleg(key);

                // Reloaded after processing so Status and the ELBELOR fields reflect what the job
                // wrote. The lookup uses the raw parameters again rather than the key, through the
                // overload without a table mode.
                var mdeBeleg = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_SessionId").Value.ToInt32(), ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_MachineId").Value, long.Parse(((DataContainerSet<NamedParameter>)parameters).TryGetItem("_MdeBelId").Value));

                // !!!
                // Workaround: Das passende Infonummer / Aktionscode für das Statusfeld gibts erst mit dem Release 7.50; deshalb hardcoded!
                if (mdeBeleg.Status != 0)
                    throw new OfficeLineException(25020, mdeBeleg.MdeFehler);

                // IstSammelbeleg documents stop here without any output parameters.
                if (mdeBeleg.IstSammelbeleg)
                {
                    return parameters;
                }

                var belegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeBeleg.MdeBelegkennzeichen, true, "abaMdeBelegarten");
                if (!belegart.IstEKBeleg && !belegart.IstVKBeleg)
                {
                    return parameters;
                }
                // IstEKBeleg is tested first, so a type flagged as both yields 4100; IstVKBeleg
                // alone yields 4000.
                parameters.SetParameter("_Erfassungsart", belegart.IstEKBeleg ? 4100 : 4000);
                parameters.SetParameter("_BelIdELBELOR", mdeBeleg.BelIdELBELOR);
                parameters.SetParameter("_BelegnummerELBELOR", mdeBeleg.BelegnummerELBELOR);
                return parameters;
            }
            catch (Exception ex)
            {
                // Any exception, including one raised inside the job, cancels with its message.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }


        /// <summary>
        /// Nothing to prepare; all work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
