/*
 * Loads and stores sales conditions for documents and their lines. SetKunde fills the document's
 * price-basis flag from a client property, then loads the document-level conditions.
 * GetStammForPos picks each line's conditions by matching article patterns, date range and
 * customer. Insert writes the conditions held on the document and on its lines to abaKondVKBelPos,
 * and the Get methods read them back ordered by Ebene and KonditionID. GetStammForBeleg loads only
 * invoice-ineffective rows booked to "Debitor", and GetStammForPos leaves exactly those out, so
 * the two split that kind between document and line.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.Konditionen.Data
{
    public static class KonditionenVKData
    {
        /// <summary>
        /// Copies the condition list id from the debtor account row (KtoArt 'D') that matches the
        /// document's A0Konto into the document's USER_Konditionsliste field.
        /// </summary>
        public static void SynchBelegAndKontoUserFields(Mandant man, Beleg beleg)
        {
            const string sqlSet = "select USER_Konditionsliste from ELBELORKontokorrent where Mandant = @manId and KtoArt = 'D' and Kto = @kto";
            beleg.UserProperties["USER_Konditionsliste"].Value = man.MainDevice.ExecuteScalar<string>(sqlSet, new { manId = man.Id, kto = beleg.A0Konto });
        }

        /// <summary>
        /// The price-basis flag is written before the document-level conditions are loaded; the
        /// KonditionList that GetStammForBeleg returns is not kept here.
        /// </summary>
        public static void SetKunde(Mandant man, Beleg beleg)
        {
            beleg.UserProperties["USER_IstPreisbasisLiefertermin"].Value = man.PropertyManager.GetValue((int)Constants.ManPropPreisBasis).ToBoolean();
            KonditionenVKData.GetStammForBeleg(man, beleg);
        }

        public static void Delete(Mandant man, int belPosId)
        {
            const string sql = "delete from abaKondVKBelPos where Mandant = @mandant and BelPosId = @belPosId";
            man.MainDevice.Execute(sql, new { mandant = man.Id, belPosId });
        }

        /// <summary>
        /// Returns every stored row of the document, document-level (BelPosId 0) and line rows
        /// alike, ordered by Ebene and then KonditionID.
        /// </summary>
        public static List<KonditionAbfItem> GetPositionsKonditionen(Mandant man, int belId)
        {
            const string sql = "select * from abaKondVKBelPos where Mandant = @mandant and BelId = @belId order by Ebene, KonditionID";
            return man.MainDevice.Query<KonditionAbfItem>(sql, new { mandant = man.Id, belId }).ToList();
        }

        public static List<KonditionAbfItem> Get(Mandant man, int belId)
        {
            const string sql = "select * from abaKondVKBelPos where Mandant = @mandant and BelId = @BelId order by Ebene, KonditionID";
            return man.MainDevice.Query<KonditionAbfItem>(sql, new { mandant = man.Id, belId }).ToList();
        }

        /// <summary>
        /// BelPosID and Tan are reset to 0 on the returned copies so they no longer point at the
        /// source line; Insert sets BelPosID again when they are written for a line.
        /// </summary>
        public static List<KonditionAbfItem> GetReferenz(Mandant man, int belPosId)
        {
            const string sql = "select * from abaKondVKBelPos where Mandant = @mandant and BelPosId = @belPosId order by Ebene, KonditionID";
            var list = man.MainDevice.Query<KonditionAbfItem>(sql, new { mandant = man.Id, belPosId }).ToList();
            foreach (var item in list)
            {
                item.BelPosID = 0;
                item.Tan = 0;
            }
            return list;
        }

        /// <summary>
        /// Replaces the stored conditions. Document-level rows and rows of all item and instruction
        /// lines are deleted first, then document-level rows are inserted with BelPosID 0 and line rows with the line
        /// handle. Running it twice therefore leaves no duplicates for those lines.
        /// </summary>
        public static void Insert(Mandant man, Beleg beleg)
        {
            const string deleteSql = "delete from abaKondVKBelPos where Mandant = @mandant and (BelPosId IN @belPosIds or (BelId = @belId and BelPosId = 0))";
            // Only instruction and article lines take part; rows of lines of any other type are
            // neither deleted nor rewritten.
            var posList = beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Instruktion || p.Positionstyp == Positionstyp.Artikel).ToList();
            var belPosIds = posList.Select(p => p.Handle).ToArray();
            man.MainDevice.Execute(deleteSql, new { mandant = man.Id, belPosIds, belId = beleg.Handle });
            // The insert statement is built once inside the current connection and transaction and
            // reused for every row below.
            var insertSql = SqlBuilder.GetSqlInsertString<KonditionAbfItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "abaKondVKBelPos", null!, "KonditionListeID,KonditionGruppe");
            // Each condition object is changed in place: Mandant, BelId and BelPosID are
            // overwritten before it is written.
            foreach (var kond in beleg.GetKonditionen())
            {
                kond.Mandant = man.Id;
                kond.BelId = beleg.Handle;
                kond.BelPosID = 0;
                man.MainDevice.Execute(insertSql, kond);
            }
            foreach (var pos in posList)
            {
                foreach (var kond in pos.GetKonditionen())
                {
                    kond.Mandant = man.Id;
                    kond.BelId = beleg.Handle;
                    kond.BelPosID = pos.Handle;
                    man.MainDevice.Execute(insertSql, kond);
                }
            }
        }

        public static KonditionList GetStammForBeleg(Mandant man, Beleg beleg)
        {
            var konditionListeId = beleg.GetKonditioneListeId();
            // With no list id, an empty KonditionList is set on the document, and the query below
            // still runs with that id.
            if (string.IsNullOrWhiteSpace(konditionListeId))
            {
                beleg.SetKonditionen(new KonditionList());
            }

            // Selects the rows of the document's list that have at least one abaKonditionArtikel
            // row, KonditionTyp 1 and RueckstellungKonto 'Debitor', and whose validity range holds
            // the conditions date; a null GueltigVon or GueltigBis is replaced by the date minus
            // or plus one, so a missing bound never excludes it.
            const string sql = "SELECT abaKonditionen.* FROM abaKonditionen with (readuncommitted) where exists(select 1 from abaKonditionArtikel where Mandant =  abaKonditionen.Mandant and KonditionID = abaKonditionen.KonditionID and abaKonditionen.Mandant = @manId and abaKonditionen.KonditionListeID = @konditionListeId and KonditionTyp = 1 and RueckstellungKonto = 'Debitor'and @liefertermin between isnull(GueltigVon, @liefertermin - 1) and isnull(GueltigBis, @liefertermin + 1))ORDER BY abaKonditionen.Ebene, abaKonditionen.KonditionID";
            var konditionen = man.MainDevice.Query<KonditionAbfItem>(sql, new { manId = man.Id, konditionListeId, liefertermin = beleg.GetKonditionenDatum() });
            var retVal = new KonditionList();
            foreach (var kond in konditionen)
            {
                kond.BezeichnungGruppe = KonditionenData.GetBezeichnung(man, kond.KonditionGruppe, Constants.KonditionGruppeTyp);
                kond.BezeichnungListe = KonditionenData.GetBezeichnung(man, kond.KonditionListeID, Constants.KonditionListeTyp);
            }
            retVal.AddRange(konditionen);
            return retVal;
        }

        public static KonditionList GetStammForPos(Mandant man, BelegPosition pos)
        {
            var konditionListeId = pos.Parent.GetKonditioneListeId();
            if (string.IsNullOrWhiteSpace(konditionListeId))
            {
                pos.SetKonditionen(new KonditionList());
            }

            // Each article column in abaKonditionArtikel is a pattern in which '*' becomes the SQL
            // '%' and null matches anything, so ArtikelNummer 'AB*' matches the article 'AB100';
            // AlleArtikelBeruecksichtigen = -1 skips the article test. The customer test looks for
            // A0Konto as a substring of Kunden, and a null Kunden accepts every customer.
            const string sql = "SELECT abaKonditionen.* FROM abaKonditionen with (readuncommitted)  where (exists (  select 1 from abaKonditionArtikel where Mandant =  abaKonditionen.Mandant   and KonditionID = abaKonditionen.KonditionID   and @artikelnummer Like REPLACE(isnull(abaKonditionArtikel.ArtikelNummer, '*'), '*', '%')   and @auspraegungId like isnull(abaKonditionArtikel.AuspraegungID, @auspraegungId)   and @hauptartikelgruppe like REPLACE(isnull(abaKonditionArtikel.Hauptartikelgruppe, '*'), '*', '%')   and @vaterartikelgruppe like REPLACE(isnull(abaKonditionArtikel.Vaterartikelgruppe, '*'), '*', '%')   and @artikelgruppe like REPLACE(isnull(abaKonditionArtikel.ArtikelGruppe, '*'), '*', '%')  ) or abaKonditionen.AlleArtikelBeruecksichtigen = -1) and abaKonditionen.Mandant = @manId  and abaKonditionen.KonditionListeID = @konditionListeId  and @liefertermin between isnull(GueltigVon, @liefertermin - 1) and isnull(GueltigBis, @liefertermin + 1) and CHARINDEX(@kunde, isnull(abaKonditionen.Kunden, @kunde)) > 0 ORDER BY abaKonditionen.Ebene , abaKonditionen.KonditionID";
            var konditionen = man.MainDevice.Query<KonditionAbfItem>(sql, new { manId = man.Id, konditionListeId, pos.Artikelnummer, auspraegungId = pos.AuspraegungsHandle.ToString(), pos.Artikelgruppe, pos.Hauptartikelgruppe, pos.Vaterartikelgruppe, liefertermin = pos.GetKonditionenDatum(), kunde = pos.Parent.A0Konto });
            var retVal = new KonditionList();
            foreach (var kond in konditionen)
            {
                kond.BezeichnungGruppe = KonditionenData.GetBezeichnung(man, kond.KonditionGruppe, Constants.KonditionGruppeTyp);
                kond.BezeichnungListe = KonditionenData.GetBezeichnung(man, kond.KonditionListeID, Constants.KonditionListeTyp);
                // The first invoice-ineffective condition without a provision account stops the
                // loop: the error is logged and added to the document as an information item with
                // code 25020, and the still empty retVal is returned, so the line gets no
                // conditions at all.
                if (kond.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam && string.IsNullOrWhiteSpace(kond.RueckstellungKonto))
                {
                    var error = "Rückstellungskonto muss bei rechnungsunwirksamen Konditionen gesetzt sein. " + kond.BezeichnungListe + "::" + kond.BezeichnungGruppe;
                    Integration.Logging.TraceLog.LogError(error);
                    pos.Parent.Errors.Add(new Renlarex.OfficeLine.Shared.ApplicationStateInfoItem(25020, error, severity: Renlarex.OfficeLine.Shared.ApplicationStateSeverity.Information));
                    return retVal;
                }
            }
            // Invoice-ineffective rows booked to the debtor account are left out, because
            // GetStammForBeleg loads them for the document. ToLower only runs for
            // invoice-ineffective rows, and the loop above has already checked that their
            // RueckstellungKonto is not blank.
            retVal.AddRange(konditionen.Where(k => k.KonditionTyp != Constants.KonditionTyp.RechnungsUnwirksam || k.RueckstellungKonto.ToLower() != Constants.RueckstellungKontoDebitor));
            return retVal;
        }

        /// <summary>
        /// Matches the stored row by client, line id and KonditionID; a null Tan is written as 0.
        /// </summary>
        internal static void UpdateTransactionTan(Mandant man, KonditionAbfItem kond)
        {
            const string sql = "update abaKondVKBelPos set Tan = @Tan Where Mandant = @manId and BelPosId = @belPosId and KonditionId = @kondId";
            man.MainDevice.Execute(sql, new { Tan = kond.Tan.GetValueOrDefault(), manId = man.Id, belPosId = kond.BelPosID, kondId = kond.KonditionID });
        }
    }
}
