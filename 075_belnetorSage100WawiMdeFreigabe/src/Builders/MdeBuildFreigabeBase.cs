/*
 * Holds the state and helpers shared by the release builders: Mandant, config, locks, Errors and
 * the released MDE documents. Initialize stores the Mandant and config and checks the mobile data
 * entry licence. Each operation's base method replaces Errors, and BelegFreigabe also replaces
 * FreigabeBelege, so overrides call the base first and then fill them. SplitFreigabeBelIds and
 * GetFreigabeBelPosIds break the key's ID lists into groups and the positions that belong to each
 * group. CreateSemaphore locks each document before work, and DisposeSemaphore releases the locks
 * afterwards. Print and GetPrintKeys read FreigabeBelege.
 */
using belnetor.OfficeLine.Wawi.MDE;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Helpers;
using MdeBeleg = belnetor.OfficeLine.Wawi.MDE.MdeBeleg;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Builders
{
    public abstract class MdeBuildFreigabeBase : IMdeBuildFreigabe
    {
        public Mandant Mandant { get; private set; }
        public MdeBuildFreigabeConfig MdeBuildFreigabeConfig { get; private set; }
        /// <summary>
        /// Filled by CreateSemaphore, one entry per locked document; DisposeSemaphore disposes
        /// every entry in it.
        /// </summary>
        public List<Semaphore> SemaphorenBelege { get; } = new List<Semaphore>();
        /// <summary>
        /// Replaced by a new instance in Initialize and at the start of each operation, so a
        /// reference taken earlier keeps only the old entries.
        /// </summary>
        public ApplicationStateInfo Errors { get; private set; } = new ApplicationStateInfo();
        public List<MdeBeleg> FreigabeBelege { get; private set; } = new List<MdeBeleg>();

        public virtual void Initialize(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig)
        {
            // A null Mandant throws ArgumentNullException; the config is stored without a check.
            Mandant = man ?? throw new ArgumentNullException(nameof(Mandant), @"Mandant nicht übergeben.");
            MdeBuildFreigabeConfig = mdeBuildFreigabeConfig;
            if (FreigabeBelege == null)
                FreigabeBelege = new List<MdeBeleg>();
            Errors = new ApplicationStateInfo();
            // Without a valid licence, the call throws OfficeLineException 25020 with the summary
            // of the errors the check recorded.
            if (!SecurityHelper.LicValid(Mandant, Errors, "mobile Datenerfassung", belnetor.Mde.SecurityParameter.SecurityApps.MobileDataEntry))
                throw new OfficeLineException(25020, Errors.GetDescriptionSummary());
        }

        public virtual void BelegFreigabe(MdeFreigabeKey mdeFreigabeKey)
        {
            Errors = new ApplicationStateInfo();
            FreigabeBelege = new List<MdeBeleg>();
        }

        public virtual void BelegFreigabeValidate(MdeFreigabeKey mdeFreigabeKey)
        {
            Errors = new ApplicationStateInfo();
        }

        public virtual void BelegFreigabeDelete(MdeFreigabeKey mdeFreigabeKey)
        {
            Errors = new ApplicationStateInfo();
        }

        public virtual void Print()
        {
            if (MdeBuildFreigabeConfig.PrintFreigabeBeleg)
            {
                // The printer is looked up only when the config names none, and the result is
                // stored in the config so later prints reuse it.
                if (string.IsNullOrWhiteSpace(MdeBuildFreigabeConfig.PrinterFreigabeBeleg))
                    MdeBuildFreigabeConfig.PrinterFreigabeBeleg = PrintHelper.GetPrinterFreigabeBeleg(Mandant, MdeBuildFreigabeConfig.ReferenzTypShortValue, true);
                PrintHelper.PrintFreigabeBeleg(Mandant, FreigabeBelege, MdeBuildFreigabeConfig.PrinterFreigabeBeleg);
            }
        }

        public virtual Dictionary<string, List<string>> GetPrintKeys()
        {
            var printKeys = new Dictionary<string, List<string>>();

            var keys = new List<string>();
            FreigabeBelege.ForEach(m =>
            {
                // For example, MachineID 3, SessionID 7 and MdeBelID 120 give "MachineID:=3;
                // SessionID:=7; MdeBelID:=120"; repeated documents are listed once.
                var key = $"MachineID:={m.MachineID}; SessionID:={m.SessionId}; MdeBelID:={m.MdeBelID}";
                if (!keys.Contains(key))
                    keys.Add(key);
            });
            if (keys.Any())
                printKeys.Add("FreigabeBelege", keys);

            return printKeys;
        }

        public virtual List<string> SplitFreigabeBelIds(string belIdList)
        {
            // A null, empty or blank list gives an empty result, so callers' loops do nothing.
            if (string.IsNullOrWhiteSpace(ConversionHelper.ToString(belIdList)))
                return new List<string>();

            // In Sammelfreigabe, the whole list is one group and is released in one converter
            // call.
            if (MdeBuildFreigabeConfig.Sammelfreigabe)
                return new List<string>() { belIdList };

            var returnValue = new List<string>();
            // The list is split on commas, so "3,4" gives the groups "3" and "4".
            foreach (var s in belIdList.Split(','))
                returnValue.Add(s);
            return returnValue;
        }

        public virtual string GetFreigabeBelPosIds(string belIdList, string belPosIdList)
        {
            // The list is returned unchanged in Sammelfreigabe or when either list is empty, so
            // the converter then gets every position or none.
            if ((MdeBuildFreigabeConfig.Sammelfreigabe) || (string.IsNullOrWhiteSpace(ConversionHelper.ToString(belIdList))) || (string.IsNullOrWhiteSpace(ConversionHelper.ToString(belPosIdList))))
                return belPosIdList;

            var posIdList = new List<string>();
            var pIdList = belPosIdList.Split(',');
            var bIdList = belIdList.Split(',');
            // The result follows the order of the document IDs, then the order of the positions:
            // belIdList "2,1" with "1::5,2::4" gives "2::4,1::5".
            for (var i = 0; i < bIdList.Length; i++)
            {
                var belId = bIdList[i];
                // A position belongs to a document when it starts with "id::", so document 1 does
                // not match "11::5".
                posIdList.AddRange(pIdList.Where(bp => bp.StartsWith(belId + "::", StringComparison.Ordinal)));
            }
            return string.Join(",", posIdList);
        }

        public bool CreateSemaphore(MdeFreigabeKey mdeFreigabeKey, string atom)
        {
            // With locking turned off in the config, the method reports success without locking
            // anything.
            if (!MdeBuildFreigabeConfig.CreateSemaphore)
                return true;

            // Commas and semicolons split the list here, so each document is locked on its own.
            var belIds = mdeFreigabeKey.BelIdList.Split(',', ';').ToList();
            try
            {
                foreach (var belId in belIds)
                {
                    // Each lock uses the caller's atom, such as "Beleg (VK)", with the document ID
                    // as key and OnWrite mode. A failed lock is turned into an exception, which
                    // the catch below handles.
                    var semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(atom, belId, SemaphoreLockMode.OnWrite);
                    if (semaphore.Failed)
                        throw new OfficeLineException(25020, semaphore.LockDescription);

                    SemaphorenBelege.Add(semaphore);
                }
            }
            catch (Exception exc)
            {
                // Any exception becomes error 25020 and a false result. Locks acquired before the
                // failure stay in SemaphorenBelege, so the caller's DisposeSemaphore releases
                // them.
                Errors.AppendError(25020, exc.Message);
                return false;
            }

            return true;
        }

        public void DisposeSemaphore()
        {
            SemaphorenBelege.ForEach(s => s.Dispose());
        }
    }
}
