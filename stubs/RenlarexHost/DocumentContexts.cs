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
        /// <summary>The context for a document list id, or null when the id is none or no BelID (FaBelID) is given.</summary>
        public static GarritixContextEngine Create(Mandant man, L id, Dictionary<string, string> args, ref Beleg beleg)
        {
            // a production order's events (042): FaBelID=<n>, with FaSave=1 the context of saving it; the events of one run
            // share one loaded order, as the host's events of one order do
            if (args.TryGetValue("FaBelID", out var faBelId))
            {
                var faId = int.Parse(faBelId, CultureInfo.InvariantCulture);
                if (Order.Man != man || Order.Id != faId) Order = (man, faId, new Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man));
                var fa = Order.Fa;
                if (fa.BelegHandle != faId && !fa.Load(faId, true)) throw new ArgumentException("production order " + faBelId + " not found");
                // the web entry's order proxy (061, lists 384/388/390): ServiceCall=<name>, Container.<field>=<value>
                var faContainer = new DataContainer();
                foreach (var kv in args.Where(a => a.Key.StartsWith("Container.", StringComparison.OrdinalIgnoreCase))) faContainer.Fill(kv.Key.Substring(10), kv.Value);
                switch (id)
                {
                    case L.FertigungsbelegProxyServiceCall: return new Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegHandlerDataServiceCall(man, id, fa, args.TryGetValue("ServiceCall", out var fsc) ? fsc : string.Empty);
                    case L.FertigungsbelegProxyFaBelegToContainer: return new Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegProxyFaBelegToContainer(man, id, fa, faContainer);
                    case L.FertigungsbelegProxyContainerToFaBeleg: return new Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegProxyContainerToFaBeleg(man, id, fa, faContainer);
                }
                // the order about to be loaded onto the work places (181), handed in a parameter bag ("FABeleg")
                if (id == L.FertigungsAuftrag_Before_Einlasten)
                    return new Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextParameterBag(man, id, new Renlarex.OfficeLine.Shared.ParameterBag { ObjectValues = { ["FABeleg"] = fa } });
                // FaBag=1: the order engine's parameter-bag context (188's type) with the order as "FABeleg" (156's list 116)
                if (args.ContainsKey("FaBag"))
                {
                    var faBag = new Renlarex.OfficeLine.Shared.ParameterBag();
                    faBag.ObjectValues["FABeleg"] = fa;
                    var bagType = Type.GetType("Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag, Renlarex.OfficeLine.Pps.RueckmeldungEngine", true);
                    return (GarritixContextEngine)Activator.CreateInstance(bagType, faBag);
                }
                return args.ContainsKey("FaSave") ? (GarritixContextEngine)new Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave(man, id, fa)
                                                  : new Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg(man, id, fa);
            }
            // the booking automat's transaction events (184): Tan=<n>, a reversal's new number Tan2=<n>; the deleted
            // transaction comes without its booking (deleted from the journal); the booking events (Buchung*, TransaktionPost
            // [Post=0], TransaktionUpdate) come with the saved booking Tan
            if (args.TryGetValue("Tan", out var tanText))
            {
                var tan = int.Parse(tanText, CultureInfo.InvariantCulture);
                if (id == L.TransaktionDelete || id == L.TransaktionReverse)
                    return id == L.TransaktionReverse ? (GarritixContextEngine)new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTanTan2(man, id, tan, args.TryGetValue("Tan2", out var tan2) ? int.Parse(tan2, CultureInfo.InvariantCulture) : 0)
                                                      : new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionTanStateAttribAdresse(man, id, new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man), tan);
                // one loaded booking for the events of one run (A+B), as the host keeps it while it is worked on
                if (Booking.Man != man || Booking.Tan != tan) Booking = (man, tan, new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man));
                var ta = Booking.Ta;
                if ((id.ToString().StartsWith("Buchung", StringComparison.Ordinal) || id == L.TransaktionPost || id == L.TransaktionUpdate) && ta.Buchung == null && !ta.Load(tan))
                    throw new ArgumentException("booking " + tan + " not found");
                switch (id)
                {
                    case L.BuchungBeforeSave: case L.BuchungAfterSave: case L.BuchungLoad: return new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextBuchungTan(man, id, ta.Buchung, tan);
                    case L.BuchungConfirm: return new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextBuchungErrors(man, id, ta.Buchung, man.ApplicationStateInfo);
                    case L.BuchungClear: return new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextBuchung(man, id, ta.Buchung);
                    case L.TransaktionPost: return new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionBuchungTanPost(man, id, ta, ta.Buchung, tan, !args.TryGetValue("Post", out var post) || post != "0");
                    case L.TransaktionUpdate: return new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionBuchungTan(man, id, ta, ta.Buchung, tan);
                }
            }
            // the inventory events (074, 020): ZaehlisteId=<count list>, the take-over on today's count date
            if (args.TryGetValue("ZaehlisteId", out var zl))
            {
                var zaehliste = int.Parse(zl, CultureInfo.InvariantCulture);
                switch (id)
                {
                    case L.BeforeInventurUebernahme:
                        return new Renlarex.OfficeLine.Wawi.Inventur.GarritixContextBeforeInventurUebernahme(man, id, zaehliste, new Renlarex.OfficeLine.Wawi.LagerEngine.Inventur(man, DateTime.Today, (short)DateTime.Today.Year));
                    case L.AfterInventurUebernahme: return new Renlarex.OfficeLine.Wawi.Inventur.GarritixContextAfterInventurUebernahme(man, id, zaehliste);
                    case L.AfterInventurDelete: return new Renlarex.OfficeLine.Wawi.Inventur.GarritixContextAfterInventurDelete(man, id, zaehliste);
                    case L.WawiInventurHistorieAfterInsert: return new Renlarex.OfficeLine.Wawi.Inventur.GarritixContextWawiInventurHistorieAfterInsert(man, id, zl);
                }
            }
            // the stock-posting data service's events (096) on one booking for the events of one run: BuchungsID=<n> (a saved
            // booking of ELBELORLagerplatzbuchungen) or a new one Artikelnummer=<a> [AuspraegungID=<n>]; Charge=<batch> the
            // batch entry; the stock assistant's serial-number line (097): Seriennummer=<sn> [Timestamp=<t>];
            // Container.<f>=<v> [VersionStamp=<v>] the service's container
            switch (id)
            {
                case L._512List: case L._497List: case L._494List: case L._495List: case L._515List: case L._516List:
                case L.LagerbuchungAssistentProxySeriennummerToContainer: case L.LagerbuchungAssistentProxyContainerToSeriennummer:
                    if (Stock.Man != man)
                    {
                        var serial = new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.SeriennummerPosition { Seriennummer = args.TryGetValue("Seriennummer", out var s) ? s : null };
                        if (args.TryGetValue("Timestamp", out var ts)) serial.Bag.StringValues["Timestamp"] = ts;
                        Stock = (man, Buchung(man, args), new Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragTransfer { Charge = args.TryGetValue("Charge", out var ch) ? ch : null }, serial);
                    }
                    var lc = new DataContainer { VersionStamp = args.TryGetValue("VersionStamp", out var vs) ? vs : null };
                    foreach (var kv in args.Where(a => a.Key.StartsWith("Container.", StringComparison.OrdinalIgnoreCase))) lc.Fill(kv.Key.Substring(10), kv.Value);
                    PrintContainer = lc;
                    var charge = Stock.Charge;
                    var sn = Stock.Serial;
                    switch (id)
                    {
                        case L._512List: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyAfterLoad(man, id, Stock.Buchung);
                        case L._497List: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyEnable(man, id, Stock.Buchung);
                        case L._494List: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyContainerToLagerbuchung(man, id, Stock.Buchung, lc);
                        case L._495List: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyLagerbuchungToContainer(man, id, Stock.Buchung, lc);
                        case L._515List: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge(man, id, charge, lc);
                        case L._516List: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyLagerbuchungChargeToContainerCharge(man, id, charge, lc);
                        case L.LagerbuchungAssistentProxySeriennummerToContainer: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungAssistentProxySeriennummerToContainer(man, sn, lc);
                        default: return new Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungAssistentProxyContainerToSeriennummer(man, sn, lc);
                    }
            }
            // a production feedback saved, updated or deleted (181: Rueckmeldungen_*, 034: PPS_RUECKMELDUNG_*, 042: the lists it
            // takes by number, 146, 99 and 101, with Rm.<property>=…): a new feedback of 188's engine (given as a plug-in) filled
            // from Rm.<property>=<value>, handed in the engine's parameter bag ("Rueckmeldung"); the events of one run share the
            // feedback and its bag, as the engine fires one feedback's events
            if (id.ToString().StartsWith("Rueckmeldungen_", StringComparison.Ordinal) || id == L.PPS_RUECKMELDUNG_UPDATE || id == L.PPS_RUECKMELDUNG_LOESCHEN
                || args.Keys.Any(k => k.StartsWith("Rm.", StringComparison.Ordinal)))
            {
                var rmType = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType("Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung", false)).FirstOrDefault(t => t != null)
                             ?? throw new ArgumentException("the feedback events need 188's engine as a plug-in");
                if (Feedback.Man != man)
                {
                    var rm = Activator.CreateInstance(rmType);
                    rmType.GetMethod("Init", new[] { typeof(Mandant) }).Invoke(rm, new object[] { man });
                    foreach (var kv in args.Where(a => a.Key.StartsWith("Rm.", StringComparison.Ordinal)))
                    {
                        var prop = rmType.GetProperty(kv.Key.Substring(3));
                        prop.SetValue(rm, prop.PropertyType.IsEnum ? Enum.Parse(prop.PropertyType, kv.Value) : Convert.ChangeType(kv.Value, prop.PropertyType, CultureInfo.InvariantCulture));
                    }
                    Feedback = (man, new Renlarex.OfficeLine.Shared.ParameterBag { ObjectValues = { ["Rueckmeldung"] = rm } });
                }
                var rmContext = (GarritixContextEngine)Activator.CreateInstance(rmType.Assembly.GetType("Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag"), Feedback.Bag);
                typeof(GarritixContextEngine).GetProperty("Mandant").SetValue(rmContext, man);
                typeof(GarritixContextEngine).GetProperty("ListId").SetValue(rmContext, id);
                return rmContext;
            }
            // a stock booking saved (020, 061: 109): BuchungsID=<n> of ELBELORLagerplatzbuchungen, with its movement type,
            // article, quantities and price
            if (args.ContainsKey("BuchungsID"))
            {
                var buchung = Buchung(man, args);
                buchung.BuchungsHandleNew = buchung.BuchungsHandle;
                buchung.Lagerbewegungsart = new Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart(man, DateTime.Today) { Bewegungsart = buchung.Bewegungsart };
                return new Renlarex.OfficeLine.Wawi.LagerEngine.GarritixContextLagerbuchung(man, id, buchung);
            }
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
            // a list of the document print run given by its number (140: print start, position, invoice start, reports):
            // Belegdruck=1 makes the print context; InfodruckHandle=<n> IstPrepareInfoDruck=1 IstUebersetzung=1 CurrentTableItemIndex=<n>
            // a document list given by its number whose name here is another list's (156): Proxy=AfterLoad|AfterDelete makes
            // the document proxy's context after load/delete, Proxy=Beleg the plain document context (document delete)
            if (args.TryGetValue("Proxy", out var proxy))
                return proxy == "AfterLoad" ? new GarritixContextBelegProxyAfterLoad(man, id, beleg)
                       : proxy == "AfterDelete" ? new GarritixContextBelegProxyAfterDelete(man, id, beleg)
                       : (GarritixContextEngine)new GarritixContextBeleg(man, id, beleg);
            if (args.ContainsKey("Belegdruck"))
                return new Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck(man, id, beleg, pos)
                {
                    ConnectionID = man.MultiUserServiceMain.ConnectionId,
                    InfodruckHandle = args.TryGetValue("InfodruckHandle", out var ih2) ? int.Parse(ih2, CultureInfo.InvariantCulture) : 0,
                    InfodruckDatum = DateTime.Today,
                    InfodruckDatumDelete = DateTime.Today,
                    CurrentTableItemIndex = args.TryGetValue("CurrentTableItemIndex", out var ti2) ? int.Parse(ti2, CultureInfo.InvariantCulture) : 0,
                    IstPrepareInfoDruck = args.TryGetValue("IstPrepareInfoDruck", out var ip) && ip != "0",
                    IstUebersetzung = args.TryGetValue("IstUebersetzung", out var iu) && iu != "0"
                };
            // 020 takes the host's list ids by number, which this enum names otherwise: Context=Position|Copy|Transform gives the
            // context that number stands for; PosFlag.<name>=<n> is a mark on the position's GARRITIX properties (the pallet dialog's)
            foreach (var kv in args.Where(a => a.Key.StartsWith("PosFlag.", StringComparison.Ordinal))) pos.GARRITIXProperties.ShortValues[kv.Key.Substring(8)] = short.Parse(kv.Value, CultureInfo.InvariantCulture);
            if (args.TryGetValue("Context", out var kind))
            {
                var rest = args.Where(a => a.Key != "Context").ToDictionary(a => a.Key, a => a.Value);
                if (kind == "Position") return new GarritixContextBelegPosition(man, id, pos);
                if (kind == "Copy") { var c = (GarritixContextBelegPositionCopy)Create(man, L.Beleg_Positionen_kopieren, rest, ref beleg); return new GarritixContextBelegPositionCopy(man, id, c.PositionFrom, c.PositionTo); }
                if (kind == "Transform") return new GarritixContextBelegTransform(man, id, beleg, args.TryGetValue("QuellBelID", out var qt) ? int.Parse(qt, CultureInfo.InvariantCulture) : beleg.HandleReferenzbeleg);
            }
            if (name.StartsWith("PrintVK", StringComparison.Ordinal) || name.StartsWith("PrintEK", StringComparison.Ordinal))
            {
                // the print engine's parameters: the Access print database (PrintDataBase=<file>, opened by the DAO
                // stand-in), the document and the position
                var mode = name.Substring(5, 2);
                // the document print context (GarritixContextBelegdruck): ConnectionID=<n> (default 1) InfodruckHandle=<n> CurrentTableItemIndex=<n>
                var print = new Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck(man, id, beleg, pos)
                {
                    ConnectionID = args.TryGetValue("ConnectionID", out var cid) ? int.Parse(cid, CultureInfo.InvariantCulture) : 1,
                    InfodruckHandle = args.TryGetValue("InfodruckHandle", out var ih) ? int.Parse(ih, CultureInfo.InvariantCulture) : 0,
                    InfodruckDatum = DateTime.Today,
                    CurrentTableItemIndex = args.TryGetValue("CurrentTableItemIndex", out var ti) ? int.Parse(ti, CultureInfo.InvariantCulture) : 0
                };
                if (args.TryGetValue("PrintDataBase", out var file))
                {
                    var engine = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType("DAO.DBEngine", false)).FirstOrDefault(t => t != null)
                                 ?? throw new ArgumentException("PrintDataBase needs the DAO stand-in (stubs/DAO) beside the plug-in");
                    print.Bag.ObjectValues["Print" + mode + "DataBase"] = engine.GetMethod("OpenDatabase").Invoke(Activator.CreateInstance(engine), new object[] { file, null, null, null });
                }
                print.Bag.ObjectValues["Print" + mode + "Beleg"] = new Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg(beleg);
                // the document's number in the print run (PrintIndex=<n>, one document: 1)
                print.Bag.IntegerValues["Print" + mode + "Index"] = args.TryGetValue("PrintIndex", out var pi) ? int.Parse(pi, CultureInfo.InvariantCulture) : 1;
                if (pos != null) print.Bag.ObjectValues["Print" + mode + "Position"] = new Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition(pos);
                return print;
            }
            switch (id)
            {
                case L.VKBelegLoad:
                case L.EKBelegDelete:
                case L.Beleg_Laden:
                    return new GarritixContextBeleg(man, id, beleg);
                case L.VKBelegSave:
                case L.EKBelegSave:
                    return new GarritixContextBelegBeforeSave(man, id, beleg);
                case L.VKBelegPositionClone:
                // the conditions (067): a position copied (also across two documents)
                case L.BelegpositionAfterCopy:
                case L.BelegpositionAfterCopy2HBelege:
                case L.VKBelegPositionCopyValues:
                case L.PositionsKopieren_VK_rechterlinker:
                case L.PositionsKopieren_VK_rechterOrderer:
                case L.PositionsKopieren_EK_rechterlinker:
                case L.PositionsKopieren_EK_rechterOrderer:
                    var copy = pos == null ? null : new BelegPosition(beleg) { Positionstyp = pos.Positionstyp, Artikelnummer = pos.Artikelnummer, AuspraegungsHandle = pos.AuspraegungsHandle, Bezeichnung1 = pos.Bezeichnung1, Mengeneinheit = pos.Mengeneinheit, Menge = pos.Menge, MengeBasis = pos.MengeBasis, Einzelpreis = pos.Einzelpreis };
                    if (copy != null) beleg.Positionen.Add(copy);
                    return new GarritixContextBelegPositionCopy(man, id, pos, copy);
                case L.VK_POS_Zeile_Neu:
                case L.POS_NEU_EK_Zeile:
                case L.VKBelegPositionLoadForTransform:
                case L.VKBelegPositionPriceGetPriceSetMengeArt:
                case L.VkBelegPositionSetArtikel:
                case L.EkBelegPositionSetArtikel:
                // a position deleted (042, 018)
                case L.PositionDeleteAfter:
                // the conditions (067): a position transformed, its article or quantity set, deleted
                case L.BelegpositionAfterTransform:
                case L.BelegpositionAfterSetArtikelAnzahl:
                case L.BelegpositionAfterSetMenge:
                case L.BelegpositionAfterDelete:
                // the extended price entry (058): a position recalculated, its article price refreshed
                case L.BelegpositionRecalculate:
                case L.BelegpositionRecalculateEK:
                case L.BelegpositionRefreshArtikelpreis:
                case L.BelegpositionRefreshArtikelpreisEK:
                    return new GarritixContextBelegPosition(man, id, pos);
                // the document proxy loaded (042)
                case L.BelegAfterLoad:
                case L._166List: // 096: its pair of list 167
                    return new GarritixContextBelegProxyAfterLoad(man, id, beleg);
                case L.VKBelegProxyBeforeTransform:
                case L.VKBelegProxyAfterTransform:
                case L.BelegProxyAfterTransformVorgang:
                    return new GarritixContextBelegProxyAfterTransformVorgang(man, id, beleg);
                case L.belCustomizingTransform:
                    // the transformed document (BelID) and its source document (QuellBelID)
                    return new GarritixContextBelegTransform(man, id, beleg, args.TryGetValue("QuellBelID", out var q) ? int.Parse(q, CultureInfo.InvariantCulture) : 0);
                case L.VerkaufBelegToLieferschein:
                case L.BelegeVkToLs:
                    return new GarritixContextBelegTransform(man, id, beleg, 0);
                case L.VKBelegProxyServiceCall:
                    return ServiceCall(man, id, beleg, args);
                case L.VKBelegPositionProxyBelegPositionToContainerPosition:
                    PrintContainer = container;
                    return new GarritixContextBelegPositionProxyBelegPositionToContainerPosition(man, id, pos, container);
                case L.VKBelegPositionProxyContainerPositionToBelegPosition:
                case L.ContainerPosition: // 128 takes the dialog's screen values back under this name
                    return new GarritixContextBelegPositionProxyContainerPositionToBelegPosition(man, id, pos, container);
                // the document-control (Belegsteuerung) events: QuellBelID=<source document>
                case L.Vorgang_nach_Übernehmen:
                case L.Angebot_nach_Übernehmen:
                    return new GarritixContextBelegTransform(man, id, beleg, args.TryGetValue("QuellBelID", out var q1) ? int.Parse(q1, CultureInfo.InvariantCulture) : beleg.HandleReferenzbeleg);
                case L.Beleg_nach_Übernehmen:
                case L.Bestellung_nach_Übernehmen:
                    return new GarritixContextBelegProxyAfterTransformVorgang(man, id, beleg);
                case L.Lieferavis_Beleg_nach_Übernehmen:
                case L.Lieferschein_Beleg_nach_Übernehmen:
                    var quelle = args.TryGetValue("QuellBelID", out var q2) ? int.Parse(q2, CultureInfo.InvariantCulture) : beleg.HandleReferenzbeleg;
                    var quellbeleg = new Beleg(man, beleg.Erfassungsart);
                    return new GarritixContextBelegProxyAfterTransform(beleg, quelle, quellbeleg.Load(quelle) ? quellbeleg : null);
                case L.Lieferavis_Vorgang_Position_nach_Übernehmen:
                case L.Bestell_Angebot_Position_nach_Übernehmen:
                case L.Vorgang_Position_Artikel_setzen:
                case L.Vorgang_Position_Neuberechnen:
                // batch costs (179): a position saved, the sales prices of a position calculated
                case L.BelegPos_Save:
                case L.BelegPosAEP_AfterCalcPreiseVk:
                    return new GarritixContextBelegPosition(man, id, pos);
                case L.Beleg_Positionen_kopieren:
                case L.Beleg_Positionen_klonen:
                    var kopie = pos == null ? null : new BelegPosition(beleg) { Positionstyp = pos.Positionstyp, Artikelnummer = pos.Artikelnummer, AuspraegungsHandle = pos.AuspraegungsHandle, Bezeichnung1 = pos.Bezeichnung1, Mengeneinheit = pos.Mengeneinheit, Menge = pos.Menge, MengeBasis = pos.MengeBasis, Einzelpreis = pos.Einzelpreis };
                    if (kopie != null) beleg.Positionen.Add(kopie);
                    return new GarritixContextBelegPositionCopy(man, id, pos, kopie);
                case L.Beleg_Prüfen:
                // the consignment stock (070): the save confirmed
                case L.VkBelegSaveConfirmation:
                case L.EkBelegSaveConfirmation:
                    return new GarritixContextBelegBeforeSave(man, id, beleg);
                // the consignment stock (070): before a position's article is set, an order position saved
                case L.VkBelegPositionBeforeSetArtikel:
                case L.EkBelegPositionBeforeSetArtikel:
                case L.VkBestellungAfterSave:
                case L.EkBestellungAfterSave:
                    return new GarritixContextBelegPosition(man, id, pos);
                // the Wawi extension's events (164): save, position, transform of an order/delivery note
                case L.WawiEk:
                case L.WawiVk:
                    return new GarritixContextBelegBeforeSave(man, id, beleg);
                case L.WawiEkPos:
                case L.WawiVkPos:
                    return new GarritixContextBelegPosition(man, id, pos);
                case L.WawiBestellungTransformieren:
                case L.WawiLieferscheinTransformieren:
                    var ref0 = new Beleg(man, beleg.Erfassungsart);
                    return new GarritixContextBelegProxyAfterTransform(beleg, beleg.HandleReferenzbeleg, ref0.Load(beleg.HandleReferenzbeleg) ? ref0 : null);
                case L.WawiBestellungTransformierenVorgang:
                case L.WawiLieferscheinTransformierenVorgang:
                    return new GarritixContextBelegProxyAfterTransformVorgang(man, id, beleg);
                case L.Beleg_Service_Call:
                case L.Beleg_Service_nach_Call:
                    return ServiceCall(man, id, beleg, args);
                case L.BelegBelegProxyBelegToContainerVk:
                    PrintContainer = container;
                    return new GarritixContextBelegProxyBelegToContainer(man, id, beleg, container);
                case L.BelegBelegProxyContainerToBelegEk:
                    return new GarritixContextBelegProxyContainerToBeleg(man, id, beleg, container);
                case L.EKBelegPositionProxyBelegPositionToContainerPosition:
                    PrintContainer = container;
                    return new GarritixContextBelegPositionProxyBelegPositionToContainerPosition(man, id, pos, container);
                case L.EKBelegPositionProxyContainerPositionToBelegPosition:
                    return new GarritixContextBelegPositionProxyContainerPositionToBelegPosition(man, id, pos, container);
                // the additional costs' transform events (184): a position loaded for the transform, the transformed
                // document (BelID) after the transform with its source (QuellBelID; the proxy context is 067's transform context too)
                case L.BelegPositionLoadForTransform:
                case L.BelegPositionVorsystemLoadForTransform:
                    return new GarritixContextBelegPosition(man, id, pos);
                case L.BelegAfterTransform:
                case L.BelegVorsystemAfterTransform:
                    var ursprung = new Beleg(man, beleg.Erfassungsart);
                    var qb = args.TryGetValue("QuellBelID", out var q5) ? int.Parse(q5, CultureInfo.InvariantCulture) : beleg.HandleReferenzbeleg;
                    return new GarritixContextBelegProxyAfterTransform(id, beleg, qb, ursprung.Load(qb) ? ursprung : null);
                // the batch handlers (018): a position saved; the document after its hand-over to accounting
                case L.PositionSaveAfter:
                    return new GarritixContextBelegPosition(man, id, pos);
                case L.AfterFibuUebergabe:
                    // the engine's positions know the batch obligation of their article
                    foreach (var bp in beleg.Positionen)
                        bp.ChargenPflicht = (short)man.MainDevice.Lookup.GetInt32("Chargenpflicht", "ELBELORArtikel", "Mandant = " + man.Id + " AND Artikelnummer = " + Renlarex.Core.Tools.SqlStrings.ToSqlString(bp.Artikelnummer), 0);
                    return new GarritixContextPelriroUebergabe(man, id, beleg);
                case L.AfterPelriroUebergabe:
                    // after the hand-over (066/067): the document's transaction number (Tan=<n>, else its FibuHandle)
                    return new Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionTanStateAttribAdresse(man, id, new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion(man),
                        args.TryGetValue("Tan", out var tn) ? int.Parse(tn, CultureInfo.InvariantCulture) : beleg.FibuHandle);
                case L.PelriroUebergabeVk:
                case L.BeforePelriroUebergabe:
                    // the invoice as the hand-over to accounting builds it: booked on the document date in its period
                    return new GarritixContextBeforePelriroUebergabe(man, id, beleg, new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung { BuchungsDatum = beleg.Belegdatum, Periode = beleg.Periode });
                // the additional costs' document events (184): before save, archive save, after save/delete
                case L.BelegBeforeSave:
                case L.BelegVorsystemBeforeSave:
                    return new GarritixContextBelegBeforeSave(man, id, beleg);
                case L.BelegSaveArchiv:
                case L.BelegVorsystemSaveArchiv:
                    return new GarritixContextBelegSaveArchiv(man, id, beleg);
                case L.BelegAfterSave:
                case L.BelegVorsystemAfterSave:
                case L._204List: // 096: the document proxy saved
                case L._205List:
                    return new GarritixContextBelegProxyAfterSave(man, id, beleg);
                case L.BelegAfterDelete:
                case L.BelegVorsystemAfterDelete:
                    return new GarritixContextBelegProxyAfterDelete(man, id, beleg);
                case L.BelegToBelegContainer:
                case L.BelegProxyToContainer:
                case L.BelegProxyBelegToContainerEK: // 096: list 227
                case L.BelegToBelegProxyContainer:
                    PrintContainer = container;
                    return new GarritixContextBelegProxyBelegToContainer(man, id, beleg, container);
                case L.BelegContainerToBeleg:
                case L.BelegProxyFromContainer:
                case L.BelegProxyContainerToBeleg:
                    return new GarritixContextBelegProxyContainerToBeleg(man, id, beleg, container);
                // extended tax cases (099) and customer/supplier maintenance (137): save and check, transform, article set,
                // print areas, sales order to purchase document (QuellBelID=<sales order>), proxy container and position events
                case L.BelegSpeichernVor:
                case L.BelegPruefenVor:
                case L.BelegVorDemSpeichern:
                case L.AenderungVonBuchungsdatum:
                    return new GarritixContextBelegBeforeSave(man, id, beleg);
                case L.BelegTransformNach:
                case L.BelegTransformNachPKorr:
                case L.BelegTransform:
                case L.BelegManuelleTransformation:
                    return new GarritixContextBelegTransform(man, id, beleg, args.TryGetValue("QuellBelID", out var q3) ? int.Parse(q3, CultureInfo.InvariantCulture) : beleg.HandleReferenzbeleg);
                case L.BelegProxyNachVkTransform:
                case L.BelegProxyNachVkTransformPKorr:
                    var ref1 = new Beleg(man, beleg.Erfassungsart);
                    return new GarritixContextBelegProxyAfterTransform(beleg, beleg.HandleReferenzbeleg, ref1.Load(beleg.HandleReferenzbeleg) ? ref1 : null);
                case L.BelegPositionSetArtikelPost:
                case L.BelegPositionSetArtikelPostPKorr:
                    return new GarritixContextBelegPosition(man, id, pos);
                case L.BelegdruckPositionKopf:
                case L.BelegdruckSummenfooter:
                // the additional costs' print lists (147): foot text of a direct invoice, order/delivery-note positions
                case L.DirektrechnungFusstext:
                case L.DirektrechnungFusstext2:
                case L.AufArtikelposition:
                case L.AufAuftragPos:
                case L.LsArtikelpos:
                case L.LsArtikelposLts:
                    return new Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck(man, id, beleg, pos)
                    {
                        ConnectionID = args.TryGetValue("ConnectionID", out var cid2) ? int.Parse(cid2, CultureInfo.InvariantCulture) : 1,
                        InfodruckDatum = DateTime.Today
                    };
                case L.VKAuftrag2EK:
                    var auftrag = new Beleg(man, Erfassungsart.Verkauf);
                    return new Renlarex.OfficeLine.Wawi.Utilities.GarritixContextAfterVK2EKTransform(man, id, beleg,
                        args.TryGetValue("QuellBelID", out var q4) && auftrag.Load(int.Parse(q4, CultureInfo.InvariantCulture)) ? auftrag : null);
                case L.BelegProxyNachContainer:
                case L.BelegProxyNachContainerPKorr:
                case L.DataContainerToBeleg:
                case L.DataContainerToBelegCheckOnly:
                    return new GarritixContextBelegProxyContainerToBeleg(man, id, beleg, container);
                case L.BelegProxyVorContainer:
                case L.BelegProxyVorContainerPKorr:
                case L.BelegToDataContainer:
                case L.BelegToDataContainerCheckOnly:
                    PrintContainer = container;
                    return new GarritixContextBelegProxyBelegToContainer(man, id, beleg, container);
                case L.BelegPositionToDataContainer:
                case L.Belegposition_BelegProxyToContainer:
                case L._249List: // 096: a document position into the proxy's container position
                case L._250List:
                    PrintContainer = container;
                    return new GarritixContextBelegPositionProxyBelegPositionToContainerPosition(man, id, pos, container);
                case L.DataContainerToBelegPosition:
                case L.Belegposition_BelegProxyFromContainer:
                case L._247List: // 096: the proxy's container position into the document position
                case L._248List:
                    return new GarritixContextBelegPositionProxyContainerPositionToBelegPosition(man, id, pos, container);
                case L.BelegProxyBeforeSave:
                case L.BelegProxyBeforeSaveUndClose:
                    return new GarritixContextBelegProxyBeforeSave(man, id, beleg);
                case L.BelegPositionProxyAddArtikelposition:
                case L.BelegPositionProxyAddArtikelpositionCheckOnly:
                    return new GarritixContextBelegPositionProxyAddArtikelposition(man, id, pos);
                case L.BelegPositionProxyChangeArtikelposition:
                case L.BelegPositionProxyChangeArtikelpositionCheckOnly:
                    // Aenderung=<what changed> (Positionsaenderung, default the unit)
                    return new GarritixContextBelegPositionProxyChangeArtikelposition(man, id, pos,
                        args.TryGetValue("Aenderung", out var ae) ? (Positionsaenderung)Enum.Parse(typeof(Positionsaenderung), ae) : Positionsaenderung.ArtikelpositionMengeneinheit);
                // the create-document service calls (139)
                case L.GARRITIX_Belegproxy_BeforeCreateBelegObjektWawi:
                case L.GARRITIX_Belegproxy_AfterCreateBelegObjektWawi:
                case L.BelegProxyServiceCall:
                case L.BelegProxyServiceCallCheckOnly:
                case L.BelegServiceBeforeServiceCall:
                case L.BelegServiceBeforeServiceCall_V711:
                // the extended price entry's date take-over (058: ServiceCall=abaErwPreis{Liefertermin,Belegdatum}Uebernehmen)
                case L.BelegpositionProxyAfterServiceCallPosPreisneuberechnung:
                case L.BelegpositionProxyAfterServiceCallPosPreisneuberechnungEK:
                    return ServiceCall(man, id, beleg, args);
                default:
                    return new GarritixContextBeleg(man, id, beleg);
            }
        }

        /// <summary>A service call of the document proxy: ServiceCall=<name>; the client's values FunctionCallParameter<n>=<value>
        /// and Param.<name>=<value> are its named parameters.</summary>
        private static GarritixContextBelegProxyServiceCall ServiceCall(Mandant man, L id, Beleg beleg, Dictionary<string, string> args)
        {
            var call = new GarritixContextBelegProxyServiceCall(man, id, beleg, args.TryGetValue("ServiceCall", out var sc) ? sc : string.Empty);
            call.NamedParameters.AddRange(args.Where(a => a.Key.StartsWith("Param.", StringComparison.Ordinal) || a.Key.StartsWith("FunctionCallParameter", StringComparison.Ordinal))
                .Select(a => new Renlarex.Shared.RealTimeData.Common.NamedParameter(a.Key.StartsWith("Param.", StringComparison.Ordinal) ? a.Key.Substring(6) : a.Key, a.Value)));
            return call;
        }

        internal static DataContainer PrintContainer;

        /// <summary>The stock booking of one run's stock-posting events, its batch entry and the assistant's serial-number line.</summary>
        private static (Mandant Man, Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung Buchung, Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragTransfer Charge, Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.SeriennummerPosition Serial) Stock;

        private static Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung Buchung(Mandant man, Dictionary<string, string> args)
        {
            var b = new Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung(man, DateTime.Today, (short)DateTime.Today.Year);
            if (!args.TryGetValue("BuchungsID", out var bid))
            {
                b.Artikelnummer = args.TryGetValue("Artikelnummer", out var a) ? a : null;
                b.AuspraegungsHandle = args.TryGetValue("AuspraegungID", out var ap) ? int.Parse(ap, CultureInfo.InvariantCulture) : 0;
                return b;
            }
            var where = "Mandant = " + man.Id + " AND BuchungsID = " + int.Parse(bid, CultureInfo.InvariantCulture);
            if (!man.MainDevice.Lookup.RowExists("BuchungsID", "ELBELORLagerplatzbuchungen", where)) throw new ArgumentException("stock booking " + bid + " not found");
            b.BuchungsHandle = int.Parse(bid, CultureInfo.InvariantCulture);
            b.Artikelnummer = man.MainDevice.Lookup.GetString("Artikelnummer", "ELBELORLagerplatzbuchungen", where);
            b.AuspraegungsHandle = man.MainDevice.Lookup.GetInt32("AuspraegungID", "ELBELORLagerplatzbuchungen", where);
            b.MengeLager = man.MainDevice.Lookup.GetDecimal("MengeLager", "ELBELORLagerplatzbuchungen", where);
            b.MengeBasis = man.MainDevice.Lookup.GetDecimal("MengeBasis", "ELBELORLagerplatzbuchungen", where);
            b.Bewegungsart = man.MainDevice.Lookup.GetString("Bewegungsart", "ELBELORLagerplatzbuchungen", where);
            b.Einzelpreis = man.MainDevice.Lookup.GetDecimal("Einzelpreis", "ELBELORLagerplatzbuchungen", where);
            return b;
        }

        private static (Mandant Man, int Tan, Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion Ta) Booking;

        /// <summary>The production order and the feedback (in its engine's bag) of one run's events.</summary>
        private static (Mandant Man, int Id, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg Fa) Order;
        private static (Mandant Man, Renlarex.OfficeLine.Shared.ParameterBag Bag) Feedback;

        /// <summary>After the handlers: a save event that passed saves the document; the document is printed.</summary>
        public static void After(L id, GarritixContextEngine ctx, bool ok, Beleg beleg)
        {
            if (ctx is GarritixContextBelegProxyServiceCall created && created.Beleg != null) beleg = created.Beleg; // a new document of the call (139)
            if (ctx is Renlarex.OfficeLine.Wawi.Inventur.GarritixContextBeforeInventurUebernahme iu && iu.Inventur.Errors.NumberOfErrors > 0) Console.WriteLine("Inventur errors:\n" + iu.Inventur.Errors.GetDescriptionSummary());
            if (beleg == null && Stock.Buchung != null && ctx.GetType().Namespace == "Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine")
            {
                // the booking's and the container's values after the stock-posting events
                Console.WriteLine("stock booking " + Stock.Buchung.BuchungsHandle + " " + Stock.Buchung.Artikelnummer + string.Concat(Stock.Buchung.GarritixProperties.Keys.Select(k => " [" + k + "=" + Value(Stock.Buchung.GarritixProperties, k) + "]")));
                if (Stock.Charge.GARRITIXProperties.Keys.Any()) Console.WriteLine("  batch " + Stock.Charge.Charge + string.Concat(Stock.Charge.GARRITIXProperties.Keys.Select(k => " [" + k + "=" + Value(Stock.Charge.GARRITIXProperties, k) + "]")));
                if (Stock.Serial.Bag.Keys.Any()) Console.WriteLine("  serial number " + Stock.Serial.Seriennummer + string.Concat(Stock.Serial.Bag.Keys.Select(k => " [" + k + "=" + Value(Stock.Serial.Bag, k) + "]")));
                if (ctx is Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyEnable en) Console.WriteLine("  read-only: " + en.ReadOnlyFieldList + "; hidden: " + en.HiddenFieldList + "; disabled: " + en.DisabledFieldList);
                if (PrintContainer != null) Console.WriteLine("  container: " + string.Join(", ", PrintContainer.FieldEntries.Select(f => f.Key + "=" + f.Value)) + " VersionStamp=" + PrintContainer.VersionStamp);
            }
            // a production order's errors (the handlers leave them in the order, 156)
            var faBeleg = (ctx as Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg)?.Beleg ?? (ctx as Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave)?.Beleg;
            if (faBeleg != null && faBeleg.Errors.Count > 0) Console.WriteLine("FA errors:\n" + faBeleg.Errors.GetDescriptionSummary());
            // the order proxy's container (061: 388) and a position's container (096: 250) with their child containers
            var shown = (ctx as Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegProxyFaBelegToContainer)?.DataContainer
                        ?? (ctx is GarritixContextBelegPositionProxyBelegPositionToContainerPosition ? PrintContainer : null);
            if (shown != null)
                Console.WriteLine("  container: " + string.Join(", ", shown.FieldEntries.Select(f => f.Key + "=" + f.Value)) + string.Concat(shown.ChildEntries.Select(c => "\n  " + c.Key + ":"
                    + string.Concat(((IEnumerable<DataContainer>)c.Value).Select(d => "\n    " + string.Join(", ", d.FieldEntries.Select(f => f.Key + "=" + f.Value)))))));
            if (beleg == null) return;
            if (ctx is GarritixContextBelegBeforeSave bs && bs.DoNotSave) Console.WriteLine("DoNotSave: the document is not saved" + (beleg.Errors.NumberOfErrors > 0 ? ": " + beleg.Errors.GetDescriptionSummary() : ""));
            if (ok && (id == L.VKBelegSave || id == L.EKBelegSave))
                Console.WriteLine("save: " + (beleg.Save() ? "done" : "failed " + beleg.Errors.GetDescriptionSummary()));
            Console.WriteLine(Describe(beleg));
            if (PrintContainer != null) Console.WriteLine("  container: " + string.Join(", ", PrintContainer.FieldEntries.Select(f => f.Key + "=" + f.Value)));
        }

        public static string Describe(Beleg b)
        {
            var lines = new List<string> { (b.Erfassungsart == Erfassungsart.Einkauf ? "EK" : "VK") + " document BelID " + b.Handle + " " + b.Kennzeichen + " " + b.Belegnummer + " account " + b.A0Konto + " process " + b.VorgangsHandle + " ref " + b.HandleReferenzbeleg
                                                + string.Concat(b.UserProperties.Select(u => " {" + u.Name + "=" + u.Value + "}")) };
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
