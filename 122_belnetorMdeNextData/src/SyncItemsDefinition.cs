/*
 * Builds one static list of SyncItemDefinition entries, each pairing a table name with the item
 * type that maps its rows and a HierarchieLevel. Nothing here runs a sync; consumers read
 * SyncItems and act on the flags. Tables with abaMde, abaPaletten and ELBELOR prefixes appear next
 * to KHKIVBelege, USysClassFields and USysUserdefinedGroups. The two trailing pseudo entries have
 * an empty table name and IgnoreBySync set, and carry only a callback to FaBelegData.Get or
 * ChargeBestandData.Get for selecting rows.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.DataSync;
using Dapper;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Holds no state besides SyncItems, which its static field initializer builds once.
    /// HierarchieLevel gives the depth of each table under its parent: abaMdeBelege 0,
    /// abaMdeBelegePositionen 1, ...Referenz 2, ...ReferenzCh, ReferenzPal and ReferenzSn 3,
    /// ReferenzChAnalysen 4; abaPaletten 0, abaPalettenPos 1, abaPalettenPosChargen and
    /// abaPalettenPosSerienNr 2; abaMdeBelegarten 0, abaMdeBelegartenUser 1, its UserFields and
    /// UserFavoriten 2; ELBELORLagerorte 0 with ELBELORLagerplaetze 1. The table names match the
    /// SqlTableInstruction attributes on the item classes, for example abaArtikelEAN on
    /// ArtikelEANItem, so a rename must change both.
    /// </summary>
    public static class SyncItemsDefinition
    {
        /// <summary>
        /// readonly fixes only the reference; the List itself stays mutable and is shared by every
        /// reader. IgnoreOnline is set on the abaMdeBelege tree except abaMdeBelegeLadungstraeger,
        /// on the whole abaPaletten tree, on abaMdeIVLagerplaetze and on most ELBELOR tables;
        /// ELBELORGruppen, Mandanten, Mitarbeiter, the three Pps tables, MandantenPerioden,
        /// KHKIVBelege and both USys tables leave it unset. Six entries set SelectByClauseCallBack,
        /// and each lambda passes its first three arguments to a static Get method; only the
        /// ELBELORLagerplaetze lambda also passes the fourth.
        /// </summary>
        public static readonly List<SyncItemDefinition> SyncItems = new List<SyncItemDefinition>
        {
            new SyncItemDefinition { Table = "abaArtikelEAN", ItemType = typeof(ArtikelEANItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaArtikelKundenRestlaufzeiten", ItemType = typeof(ArtikelKundenRestlaufzeitenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaAustauschArtikel", ItemType = typeof(AustauschArtikelItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaEigenschaften", ItemType = typeof(EigenschaftenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaLadungstraeger", ItemType = typeof(LadungstraegerItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaMdeBelegarten", ItemType = typeof(MdeBelegartenItem), HierarchieLevel = 0, SelectByClauseCallBack = (cn, t, p, c) => MdeBelegartenData.Get(cn, t, p) },
            new SyncItemDefinition { Table = "abaMdeBelegartenArtikel", ItemType = typeof(MdeBelegartenArtikelItem), HierarchieLevel = 1 },
            new SyncItemDefinition { Table = "abaMdeBelegartenMessages", ItemType = typeof(MdeBelegartenMessagesItem), HierarchieLevel = 1 },
            new SyncItemDefinition { Table = "abaMdeBelegartenUser", ItemType = typeof(MdeBelegartenUserItem), HierarchieLevel = 1 },
            new SyncItemDefinition { Table = "abaMdeBelegartenUserFields", ItemType = typeof(MdeBelegartenUserFieldsItem), HierarchieLevel = 2 },
            new SyncItemDefinition { Table = "abaMdeBelegartenUserFavoriten", ItemType = typeof(BelegartenUserFavoritenItem), HierarchieLevel = 2 },
            new SyncItemDefinition { Table = "abaMdeBelege", ItemType = typeof(MdeBeleg), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeBelegeLadungstraeger", ItemType = typeof(MdeBelegLadungstraeger), HierarchieLevel = 1 },
            new SyncItemDefinition { Table = "abaMdeBelegePositionen", ItemType = typeof(MdeBelegPosition), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeBelegePositionenReferenz", ItemType = typeof(MdeBelegPositionReferenz), HierarchieLevel = 2, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeBelegePositionenReferenzCh", ItemType = typeof(MdeBelegPositionReferenzCh), HierarchieLevel = 3, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeBelegePositionenReferenzChAnalysen", ItemType = typeof(MdeBelegPositionReferenzChAnalyse), HierarchieLevel = 4, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeBelegePositionenReferenzPal", ItemType = typeof(MdeBelegPositionReferenzPal), HierarchieLevel = 3, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeBelegePositionenReferenzSn", ItemType = typeof(MdeBelegPositionReferenzSn), HierarchieLevel = 3, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMDEGeraete", ItemType = typeof(MDEGeraeteItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaMdeGrundlagen", ItemType = typeof(MdeGrundlagenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaMdeIVLagerplaetze", ItemType = typeof(MdeIVLagerplaetzeItem), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaMdeRueckMeldungen", ItemType = typeof(MdeRueckMeldungenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaMdeUser", ItemType = typeof(MdeUserItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaPaletten", ItemType = typeof(PalettenItem), HierarchieLevel = 0, IgnoreOnline = true, SelectByClauseCallBack = (cn, t, p, c) => PaletteData.Get(cn, t, p) },
            new SyncItemDefinition { Table = "abaPalettenLadungstraeger", ItemType = typeof(PalettenLadungstraegerItem), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaPalettenPos", ItemType = typeof(PalettenPosItem), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaPalettenPosChargen", ItemType = typeof(PalettenPosChargenItem), HierarchieLevel = 2, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaPalettenPosSerienNr", ItemType = typeof(PalettenPosSerienNrItem), HierarchieLevel = 2, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaPalettenSperrgruende", ItemType = typeof(PalettenSperrgruendeItem), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "abaSysMessages", ItemType = typeof(SysMessagesItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaSysStrings", ItemType = typeof(SysStringsItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "abaTransporteinheiten", ItemType = typeof(TransporteinheitenItem), HierarchieLevel = 0 },

            new SyncItemDefinition { Table = "ELBELORAdressen", ItemType = typeof(AdressenItem), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORArtikel", ItemType = typeof(ArtikelItem), HierarchieLevel = 0, IgnoreOnline = true, SelectByClauseCallBack = (cn, t, p, c) => ArtikelData.Get(cn, t, p) },
            new SyncItemDefinition { Table = "ELBELORArtikelLieferant", ItemType = typeof(ArtikelLieferantItem), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORArtikelVarianten", ItemType = typeof(ArtikelVariantenItem), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORChargen", ItemType = typeof(ChargenItem), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORGruppen", ItemType = typeof(GruppenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "KHKIVBelege", ItemType = typeof(IVBelegeItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORKontokorrent", ItemType = typeof(KontokorrentItem), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORLagerorte", ItemType = typeof(LagerorteItem), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORLagerplaetze", ItemType = typeof(LagerplaetzeItem), HierarchieLevel = 1, IgnoreOnline = true, SelectByClauseCallBack = (cn, t, p, c) => LagerplatzData.Get(cn, t, p, c) },
            new SyncItemDefinition { Table = "ELBELORMandanten", ItemType = typeof(MandantenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORMitarbeiter", ItemType = typeof(MitarbeiterItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORPpsArbeitsplaetze", ItemType = typeof(PpsArbeitsplaetzeItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORPpsArtikelSplit", ItemType = typeof(PpsArtikelSplitItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORPpsStillstandsbegruendungen", ItemType = typeof(PpsStillstandsbegruendungenItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORVarianten", ItemType = typeof(VariantenItem), HierarchieLevel = 0, IgnoreOnline = true },
            new SyncItemDefinition { Table = "ELBELORVariantenAnzeigeTexte", ItemType = typeof(VariantenAnzeigeTexteItem), HierarchieLevel = 1, IgnoreOnline = true },
            new SyncItemDefinition { Table = "USysClassFields", ItemType = typeof(USysClassFieldsItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "USysUserdefinedGroups", ItemType = typeof(USysUserdefinedGroupsItem), HierarchieLevel = 0 },
            new SyncItemDefinition { Table = "ELBELORMandantenPerioden", ItemType = typeof(MandantenPeriodenItem), HierarchieLevel = 0 },
            /* pseudos */
            new SyncItemDefinition { Table = "", ItemType = typeof(FaBelegItem), HierarchieLevel = 0, IgnoreBySync = true, SelectByClauseCallBack = (cn, t, p, c) => FaBelegData.Get(cn, t, p) },
            new SyncItemDefinition { Table = "", ItemType = typeof(ChargeBestandItem), HierarchieLevel = 0, IgnoreBySync = true, SelectByClauseCallBack = (cn, t, p, c) => ChargeBestandData.Get(cn, t, p) }
        };
    }
}
