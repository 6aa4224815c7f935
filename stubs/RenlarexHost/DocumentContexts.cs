// Stand-in for the Renlarex host program: the document engine's side of the document GARRITIX events. The host fires
// them with the document (or one of its positions) it is working on; here the document is loaded from the company
// database: BelID=<id> [Erfassungsart=VK|EK] [Position=<n>, 1-based] [ServiceCall=<name>] [Container.<field>=<value>]...
// A "save" event that every handler accepts is followed by the save, as the host does.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Core.Data;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace RenlarexHost
{
    internal static class DocumentContexts
    {
        /// <summary>The context for a document list id, or null when the id is none or no BelID is given.</summary>
        public static GarritixContextEngine Create(Mandant man, L id, Dictionary<string, string> args, ref Beleg beleg)
        {
            if (!args.TryGetValue("BelID", out var belId)) return null;
            var name = id.ToString();
            var erf = args.TryGetValue("Erfassungsart", out var e) ? (e.StartsWith("E", StringComparison.OrdinalIgnoreCase) ? Erfassungsart.Einkauf : Erfassungsart.Verkauf)
                      : name.StartsWith("EK", StringComparison.Ordinal) || name.EndsWith("EK", StringComparison.Ordinal) ? Erfassungsart.Einkauf : Erfassungsart.Verkauf;
            if (beleg == null)
            {
                beleg = new Beleg(man, erf);
                if (!beleg.Load(int.Parse(belId, CultureInfo.InvariantCulture))) throw new ArgumentException("document " + erf + " " + belId + " not found: " + beleg.Errors.GetDescriptionSummary());
            }
            var pos = args.TryGetValue("Position", out var p) ? beleg.Positionen[int.Parse(p, CultureInfo.InvariantCulture) - 1] : beleg.Positionen.FirstOrDefault();
            if (pos != null && args.ContainsKey("Position")) pos.Bag.ShortValues["IsSelected"] = -1;
            var container = new DataContainer();
            foreach (var kv in args.Where(a => a.Key.StartsWith("Container.", StringComparison.OrdinalIgnoreCase))) container.Fill(kv.Key.Substring(10), kv.Value);
            switch (id)
            {
                case L.VKBelegLoad:
                case L.EKBelegDelete:
                    return new GarritixContextBeleg(man, id, beleg);
                case L.VKBelegSave:
                case L.EKBelegSave:
                    return new GarritixContextBelegBeforeSave(man, id, beleg);
                case L.VKBelegPositionClone:
                case L.VKBelegPositionCopyValues:
                    var copy = pos == null ? null : new BelegPosition(beleg) { Positionstyp = pos.Positionstyp, Artikelnummer = pos.Artikelnummer, AuspraegungsHandle = pos.AuspraegungsHandle, Bezeichnung1 = pos.Bezeichnung1, Mengeneinheit = pos.Mengeneinheit, Menge = pos.Menge, MengeBasis = pos.MengeBasis, Einzelpreis = pos.Einzelpreis };
                    if (copy != null) beleg.Positionen.Add(copy);
                    return new GarritixContextBelegPositionCopy(man, id, pos, copy);
                case L.VKBelegPositionLoadForTransform:
                case L.VKBelegPositionPriceGetPriceSetMengeArt:
                    return new GarritixContextBelegPosition(man, id, pos);
                case L.VKBelegProxyBeforeTransform:
                case L.VKBelegProxyAfterTransform:
                    return new GarritixContextBelegProxyAfterTransformVorgang(man, id, beleg);
                case L.VKBelegProxyServiceCall:
                    return new GarritixContextBelegProxyServiceCall(man, id, beleg, args.TryGetValue("ServiceCall", out var sc) ? sc : string.Empty);
                case L.VKBelegPositionProxyBelegPositionToContainerPosition:
                    PrintContainer = container;
                    return new GarritixContextBelegPositionProxyBelegPositionToContainerPosition(man, id, pos, container);
                case L.VKBelegPositionProxyContainerPositionToBelegPosition:
                    return new GarritixContextBelegPositionProxyContainerPositionToBelegPosition(man, id, pos, container);
                case L.PrintVKInitTables:
                case L.PrintVKBelegKopf:
                case L.PrintVKArtikelpos:
                case L.PrintVKTextPos:
                case L.PrintVKUpdateTables:
                    // the print run: ConnectionID=<n> (default 1) InfodruckHandle=<n> CurrentTableItemIndex=<n>
                    return new Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck(man, id, beleg, pos)
                    {
                        ConnectionID = args.TryGetValue("ConnectionID", out var cid) ? int.Parse(cid, CultureInfo.InvariantCulture) : 1,
                        InfodruckHandle = args.TryGetValue("InfodruckHandle", out var ih) ? int.Parse(ih, CultureInfo.InvariantCulture) : 0,
                        InfodruckDatum = DateTime.Today,
                        CurrentTableItemIndex = args.TryGetValue("CurrentTableItemIndex", out var ti) ? int.Parse(ti, CultureInfo.InvariantCulture) : 0
                    };
                default:
                    return new GarritixContextBeleg(man, id, beleg);
            }
        }

        internal static DataContainer PrintContainer;

        /// <summary>After the handlers: a save event that passed saves the document; the document is printed.</summary>
        public static void After(L id, GarritixContextEngine ctx, bool ok, Beleg beleg)
        {
            if (beleg == null) return;
            if (ok && (id == L.VKBelegSave || id == L.EKBelegSave))
                Console.WriteLine("save: " + (beleg.Save() ? "done" : "failed " + beleg.Errors.GetDescriptionSummary()));
            Console.WriteLine(Describe(beleg));
            if (PrintContainer != null) Console.WriteLine("  container: " + string.Join(", ", PrintContainer.FieldEntries.Select(f => f.Key + "=" + f.Value)));
        }

        public static string Describe(Beleg b)
        {
            var lines = new List<string> { (b.Erfassungsart == Erfassungsart.Einkauf ? "EK" : "VK") + " document BelID " + b.Handle + " " + b.Kennzeichen + " " + b.Belegnummer + " account " + b.A0Konto + " process " + b.VorgangsHandle + " ref " + b.HandleReferenzbeleg };
            foreach (var p in b.Positionen)
                lines.Add("  pos " + p.Positionsnummer + " " + p.Positionstyp + " " + p.Artikelnummer + " Menge " + p.Menge.ToString(CultureInfo.InvariantCulture) + " " + p.Mengeneinheit
                          + " MengeBasis " + p.MengeBasis.ToString(CultureInfo.InvariantCulture) + " VorPos " + p.VorgangspositionsHandle
                          + string.Concat(p.GARRITIXProperties.Keys.Select(k => " [" + k + "=" + Value(p.GARRITIXProperties, k) + "]"))
                          + string.Concat(p.UserProperties.Select(u => " {" + u.Name + "=" + u.Value + "}")));
            return string.Join(Environment.NewLine, lines);
        }

        private static object Value(Renlarex.OfficeLine.Shared.ParameterBag bag, string key)
        {
            switch (bag.GetParameterType(key))
            {
                case TypeCode.Int16: return bag.ShortValues[key];
                case TypeCode.Int32: return bag.IntegerValues[key];
                case TypeCode.Decimal: return bag.DecimalValues[key];
                case TypeCode.String: return bag.StringValues[key];
                case TypeCode.Boolean: return bag.BooleanValues[key];
                default: return bag.ObjectValues[key];
            }
        }
    }
}
