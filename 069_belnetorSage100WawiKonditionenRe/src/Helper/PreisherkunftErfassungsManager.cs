/*
 * Holds a client context, an error collector and an info-message list for editing price-origin
 * data, and offers two ways to get a PreisherkunftErfassung. CreateDummyPreisherkunftErfassung
 * builds a read-only sample from fixed texts and, where the database yields them, a real customer
 * account and sales article. UpdatePreisherkunft rebuilds an Erfassung from an incoming data
 * container and refreshes its JSON only when the container marks it dirty. Failures there go to
 * Errors instead of propagating, so callers check the bool result and then read Errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper {

    public class PreisherkunftErfassungsManager:IDisposable {

        #region Constructors (1) 

        /// <summary>
        /// Both arguments are required; a null throws ArgumentNullException, so a constructed
        /// manager starts with a Mandant, a context and empty error and message collections.
        /// </summary>
        public PreisherkunftErfassungsManager(Mandant man, ApplicationContext appContext) {
            _mandant = man ?? throw new ArgumentNullException(nameof(man));
            AppContext = appContext ?? throw new ArgumentNullException(nameof(appContext));
            _errors = new ApplicationStateInfo();
            _infoMessageList = new List<string>();
        }

        #endregion Constructors 

        #region Properties (4) 

        public ApplicationContext AppContext { get; }

        // ReSharper disable once ConvertToAutoPropertyWhenPossible
        public ApplicationStateInfo Errors => _errors ?? (_errors = new ApplicationStateInfo());

        public Mandant Mandant => _mandant;
        public IList<string> InfoMessageList => _infoMessageList;

        #endregion Properties 

        #region Methods (3) 

		/// <summary>
		/// Delegates to ErfassungsHelper with the list that callers fill through InfoMessageList;
		/// nothing in this class adds to it.
		/// </summary>
		public string GetInfoMessageSummary() {
			return ErfassungsHelper.GetInfoMessageSummary(_infoMessageList);
		}

        /// <summary>
        /// Returns an Erfassung marked NurLesen with fixed amounts and bracketed token texts; a
        /// null belegText becomes an empty string. The item list starts with a blank header and a
        /// position-info header. A price row, a blank row, a 'Positionsrabatt' header and a
        /// discount row follow only if both lookups below find a record.
        /// </summary>
        public PreisherkunftErfassung CreateDummyPreisherkunftErfassung(string belegText) {
            var f = new PreisherkunftErfassung {Beleg = belegText ?? "", Betrag = 123.45m, Wkz = "<Wkz>",
                Position = "<Pos>: <Artikelnummer> - <Bezeichnung1>",
                Menge = 1.23m, MengeNks = 2, MitPosInfo = false
                , NurLesen = true
            };
            var preisherkunftItems = f.PreisherkunftCollection;
            var ak = new PreisherkunftItem();
            preisherkunftItems.Add(ak);
            ak.InitGruppenKopf(PreisherkunftTemplateTypes.Leerzeile
                , PreisherkunftPosTypes.TemplateInfoPosition, "Leerzeile");
            const string posInfoText = "Pos. <Pos>: <Artikelnummer> - <Bezeichnung1>";
            ak = new PreisherkunftItem();
            preisherkunftItems.Add(ak);
            ak.InitGruppenKopf(PreisherkunftTemplateTypes.Positionsinfo
                , PreisherkunftPosTypes.Verkaufsinfo, posInfoText);
            // Filters on KtoArt 'D', the current Mandant's Id and Aktiv equal to -1; only the
            // first match is used, and an empty result skips all the rest.
            var qpList = new QueryParameterList();
            qpList.AddClauseParameter(new ClauseParameter {
                ComparisonType = ClauseParameterComparisonType.Equals, FieldName = "KtoArt", Value = "D"
            });
            qpList.AddClauseParameter(new ClauseParameter {
                ComparisonType = ClauseParameterComparisonType.Equals, FieldName = "Mandant", Value = Mandant.Id
            });
            qpList.AddClauseParameter(new ClauseParameter {
                ComparisonType = ClauseParameterComparisonType.Equals, FieldName = "Aktiv", Value = -1
            });
            var koDebi = Mandant.MainDevice.Entities.Kontokorrent.GetList(qpList).FirstOrDefault();
            if (koDebi != null) {
                // A Beleg of kind LiteraDebitorenRechnung gives the sample position its context;
                // it is initialised with 'VVA', today's date and today's year cast to short, then
                // bound to the found account.
                var beleg = new Beleg(Mandant, Erfassungsart.LiteraDebitorenRechnung);
                beleg.Initialize("VVA", DateTime.Today, (short) DateTime.Today.Year);
                beleg.SetKonto(koDebi.Kto, false);

                // Uses the same Mandant and Aktiv conditions plus IstVerkaufsartikel equal to -1;
                // again only the first result counts.
                qpList = new QueryParameterList();
                qpList.AddClauseParameter(new ClauseParameter {
                    ComparisonType = ClauseParameterComparisonType.Equals, FieldName = "Mandant", Value = Mandant.Id
                });
                qpList.AddClauseParameter(new ClauseParameter {
                    ComparisonType = ClauseParameterComparisonType.Equals, FieldName = "Aktiv", Value = -1
                });
                qpList.AddClauseParameter(new ClauseParameter {
                    ComparisonType = ClauseParameterComparisonType.Equals, FieldName = "IstVerkaufsartikel", Value = -1
                });
                var artikel = Mandant.MainDevice.Entities.Artikel.GetList(qpList).FirstOrDefault();
                if (artikel != null) {
                    var pos = new BelegPosition(beleg);
                    pos.SetArtikel(artikel.Artikelnummer);
                    ak = new PreisherkunftItem();
                    preisherkunftItems.Add(ak);
                    // Each row is added to the collection before its Init call, and the Init call
                    // also receives that collection.
                    ak.InitPosPreis(Mandant, pos, PreisherkunftPosTypes.ArtikelPreis, preisherkunftItems);
                    ak = new PreisherkunftItem();
                    preisherkunftItems.Add(ak);
                    ak.InitGruppenKopf(
                        PreisherkunftTemplateTypes.Leerzeile, PreisherkunftPosTypes.TemplateInfoPosition
                        , String.Empty);
                    ak = new PreisherkunftItem();
                    preisherkunftItems.Add(ak);
                    ak.InitGruppenKopf(
                        PreisherkunftTemplateTypes.Leerzeile, PreisherkunftPosTypes.TemplateInfoPosition
                        , "Positionsrabatt");
                    ak = new PreisherkunftItem();
                    preisherkunftItems.Add(ak);
                    ak.InitPosRabatt(Mandant, pos, PreisherkunftPosTypes.ArtikelRabattTyp, preisherkunftItems);
                }
            }
            // Serialised only after every row is added, so the JSON carries the full list; if
            // either lookup found nothing, it holds just the two header rows.
            f.PreisherkunftListLoadJson =
                Newtonsoft.Json.JsonConvert.SerializeObject(f.PreisherkunftCollection);

            return f;
        }

        /// <summary>
        /// Returns true with the rebuilt Erfassung. On an exception it returns false with a null
        /// out value, after logging the exception and appending it to Errors.
        /// </summary>
        public bool UpdatePreisherkunft(DataActionRequest<DataContainer> request
            , out PreisherkunftErfassung preisherkunftErfassungReturn) {
            preisherkunftErfassungReturn = null;

            try {
                var dataContainer = new PreisherkunftErfassungDataContainer(request.Data);

                var preisherkunftErfassung = PreisherkunftErfassungDataContainer.FromDataContainer(_mandant, dataContainer);
                // Without an 'IsDirty' bag parameter, the Erfassung is returned as read from the
                // container and the JSON refresh is skipped.
                if (!preisherkunftErfassung.Bag.ExistParameter("IsDirty")) {
                    preisherkunftErfassungReturn = preisherkunftErfassung;
                    return true;
                }

                PreisherkunftErfassungsHelper.SetPreisherkunftJson(preisherkunftErfassung);

                preisherkunftErfassungReturn = preisherkunftErfassung;

                return true;
            }
            catch (Exception ex) {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                return false;
            }
        }

        #endregion Methods 

        #region Fields (4) 

        private Renlarex.OfficeLine.Engine.Mandant _mandant;

        private ApplicationStateInfo _errors;
        private IList<string> _infoMessageList;

        private bool _disposedValue;
        #endregion Fields 

        #region IDisposable Member
        /// <summary>
        /// Guarded by _disposedValue, so repeat calls do nothing; after it runs, Mandant returns
        /// null and the next Errors read creates a new, empty collector.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!_disposedValue) {
                if (disposing) {
                    _mandant = null;
                    _errors = null;
                }
                _disposedValue = true;
            }
        }

        public void Dispose() {
            Dispose(true);
        }
        #endregion
    }
}
