/*
 * Collects release details from the selected rows. It reads the record-key values from the
 * selected-row parameter or, failing that, from _RecordKey. Each value is split on colons to
 * gather distinct document ids, distinct document-position pairs and the destination document
 * codes, and to note whether a release already exists. The results are written back as underscore
 * parameters, together with the release printer for the capture mode. Missing inputs or any
 * exception set cancel with the exception message.
 */
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegfreigabePrepare : MacroProcessBase
    {
        protected override string Name => "MdeBelegfreigabePrepare";

        protected override NamedParameters Execute(NamedParameters parameters, ref Boolean cancel, ref String cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Both parameters must exist, although their values are overwritten below. A
                // missing one throws and is turned into a cancel by the catch.
                if (!parameters.Any(p => p.Name == "_BelIdSelected")) { throw new ArgumentNullException("_BelIdSelected"); }
                if (!parameters.Any(p => p.Name == "_BelPosIdSelected")) { throw new ArgumentNullException("_BelPosIdSelected"); }

                NamedParameter parameter = null;

                // The selected-row key wins; _RecordKey is required only when that key is absent.
                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey"))
                {
                    if (!parameters.Any(p => p.Name == "_RecordKey")) { throw new ArgumentNullException("RecordKey"); }

                    parameter = parameters.TryGetItem("_RecordKey");
                }
                else
                {
                    parameter = parameters.TryGetItem("$Me($IndexSelected).RecordKey");
                }

                var belIds = new List<Int32>();
                var belIdPosIds = new List<string>();
                var mdeBelegkennzeichen = new List<string>();

                Int16 erfassungsart = 0;
                Int16 posMode = 0;

                Boolean freigabeVorhanden = false;

                // Each value must have at least five colon-separated parts, otherwise indexing
                // throws and the macro cancels. For example, "17:3:X:1:0" adds 17 to belIds and
                // "17::3" to belIdPosIds. "17:0:X:1:0" adds only 17, because position 0 is
                // skipped.
                parameter?.ValueList.ForEach(v =>
                {
                    var items = v.Value.FormatUnQuoted().Split(':');

                    if (!belIds.Contains(items[0].ToInt32())){ belIds.Add(items[0].ToInt32()); }

                    if (items[1].ToInt32() > 0)
                    {
                        var belIdPosId = $"{items[0].ToInt32()}::{items[1].ToInt32()}";

                        if (!belIdPosIds.Contains(belIdPosId)) { belIdPosIds.Add(belIdPosId); }
                    }

                    // These are overwritten on every value, so after the loop they hold the last
                    // row's Erfassungsart and position mode.
                    erfassungsart = items[3].ToInt16();
                    posMode = items[4].ToInt16();

                    var freigabeGrund = items.Length > 5 ? items[5].ToString() : "";

                    var mdeBelegkennzeichenDestination = FreigabeHelper.GetFreigabeMdeBelegartenDestination(Mandant, FreigabeHelper.GetReferenzTyp(erfassungsart), items[2].ToString(), freigabeGrund);

                    if (mdeBelegkennzeichenDestination.Length > 0)
                    {
                        // Only codes not already collected are added, so the list stays free of
                        // repeats across rows.
                        mdeBelegkennzeichen.AddRange(mdeBelegkennzeichenDestination.Where(k => !mdeBelegkennzeichen.Contains(k)));
                    }

                    // The result is OR-accumulated. Once it is true, short-circuiting skips
                    // further MdeFreigabeVorhanden lookups.
                    freigabeVorhanden = freigabeVorhanden || FreigabeHelper.MdeFreigabeVorhanden(Mandant, FreigabeHelper.GetReferenzTyp(erfassungsart, true), items[0].ToInt32(), items[1].ToInt32(), "", true);
                });

                parameters.SetParameter("_Erfassungsart", erfassungsart);
                parameters.SetParameter("_PosMode", posMode);

                // A code is preset only when exactly one distinct code was found; zero or several
                // give "".
                parameters.SetParameter("_MdeBelegkennzeichen", mdeBelegkennzeichen.Count == 1 ? mdeBelegkennzeichen[0] : "");
                // A release that already exists is reported as -1, otherwise as 0.
                parameters.SetParameter("_MdeFreigabeVorhanden", (freigabeVorhanden ? -1 : 0));

                // Replaces the inputs with ", "-joined lists, for example "17, 18" and "17::3,
                // 18::1".
                parameters.SetParameter("_BelIdSelected", String.Join(", ", belIds));
                parameters.SetParameter("_BelPosIdSelected", String.Join(", ", belIdPosIds));

                // With no values, erfassungsart stays 0, and that value is used for the printer
                // lookup.
                parameters.SetParameter("_BelegdruckPrinter", PrintHelper.GetPrinterFreigabeBeleg(Mandant, FreigabeHelper.GetReferenzTyp(erfassungsart, true), false));

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }
    }
}
