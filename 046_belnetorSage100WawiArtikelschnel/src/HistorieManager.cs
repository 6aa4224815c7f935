/*
 * Builds, stores and edits a working set of history positions for one mandant and connection id,
 * on either the EK or the VK side. The three-argument constructor picks the side from the history
 * mode and loads that side's source and target document types. Validate checks the license, the
 * mode and those document-type lists. Prepare deletes the stored rows for this mandant and
 * connection id, queries the history for the chosen side and inserts the result. Load reads the
 * stored rows into HistoriePositionen, and Update and the Save methods write quantities back.
 */
#region using

using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;

using belnetor.Artikelschnellerfassung.Data;
using belnetor.Artikelschnellerfassung.Entities;
using belnetor.Artikelschnellerfassung.abaEnum;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;

using belnetor.Sage100.Wawi.Artikelschnellerfassung.Tools;
#endregion

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic
{
    /// <summary>
    /// Keeps the mandant, connection id and mode given at construction; every data call passes the
    /// mandant's main device connection and transaction, so all reads and writes here go through
    /// that one connection and transaction.
    /// </summary>
    public class HistorieManager
    {
        #region Fields

        private Mandant                			_mandant;
        /// <summary>
        /// Resolved through HistorieHelper.GetConnId and passed with the mandant id to Delete, Get,
        /// GetHistorieVK/EK and both Save calls, which is how stored rows are kept per connection.
        /// </summary>
        private int                             _connId;
        private ApplicationStateInfo            _errors;
        private HistorieModus                   _historiemodus;
        
        /// <summary>
        /// Set only by the three-argument constructor, from the mode; Validate and Prepare branch
        /// on it.
        /// </summary>
        private Erfassungsart                   _erfassungsart;
        
        private List<BelegartItem>              _zielBelegartenEK;
        private List<BelegartItem>              _zielBelegartenVK;
        private List<BelegartItem>              _quellBelegartenEK;
        private List<BelegartItem>              _quellBelegartenVK;
        
        /// <summary>
        /// Prepare and Load assign a new list here rather than filling the old one, so a list read
        /// from the property before such a call keeps its old contents.
        /// </summary>
        private List<HistoriePositionen>        _historiePositionen;

        #endregion //Fields

        #region Properties

        public int ConnId
        {
            get { return _connId; }
        }

        /// <summary>
        /// Read from the mandant settings on every access, not cached; Prepare passes the current
        /// value to the history query.
        /// </summary>
        public int AnzahlMonate
        {
            get { return HistorieHelper.GetManPropAnzahlMonate(_mandant); }
        }

        public bool UebernahmeEinzelpreis
        {
            get { return HistorieHelper.GetManPropUebernahmeEinzelpreis(_mandant); }
        }

        public List<BelegartItem> ZielBelegartenVK
        {
            get { return _zielBelegartenVK; }
        }

        public List<BelegartItem> ZielBelegartenEK
        {
            get { return _zielBelegartenEK; }
        }

        public List<BelegartItem> QuellBelegartenVK
        {
            get { return _quellBelegartenVK; }
        }

        public List<BelegartItem> QuellBelegartenEK
        {
            get { return _quellBelegartenEK; }
        }             

        public List<HistoriePositionen> HistoriePositionen
        {
            get { return _historiePositionen; }
        }

        public ApplicationStateInfo Errors
        {
            get { return _errors; }
        }
        #endregion //Properties
        
        #region ctors

        public HistorieManager()
        {
        }

        /// <summary>
        /// Sets mode None and resolves the connection id from 0; the document-type lists,
        /// Erfassungsart and the error collection are left unset.
        /// </summary>
        public HistorieManager(Mandant mandant)
        {
            _mandant = mandant;
            _historiemodus = HistorieModus.None;
            _connId = HistorieHelper.GetConnId(0);
            return;
        }

        /// <summary>
        /// Both target lists start empty, so the side that is not loaded still reports Count 0;
        /// only the chosen side's source and target lists are read, and the other side's source
        /// list stays null. A mode outside both groups, such as None, loads nothing and leaves
        /// Erfassungsart at its default value.
        /// </summary>
        public HistorieManager(Mandant mandant, int connId, HistorieModus historiemodus)
        {
            _mandant = mandant;
            _historiemodus = historiemodus;            
            _connId = HistorieHelper.GetConnId(connId);
            _zielBelegartenEK = new List<BelegartItem>();
            _zielBelegartenVK = new List<BelegartItem>();

            _historiePositionen = new List<HistoriePositionen>();
            // InEK, ZusatzposEK and VersteckParameterVK all read the VK lists and set
            // Erfassungsart VK; the mirror group below reads the EK lists. For example, mode InEK
            // fills ZielBelegartenVK and QuellBelegartenVK.
            if (_historiemodus == HistorieModus.InEK || 
                _historiemodus == HistorieModus.ZusatzposEK || 
                _historiemodus == HistorieModus.VersteckParameterVK)
            {
                _zielBelegartenVK = BelegartenData.GetZielBelegartenVK(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()).ToList();
                _quellBelegartenVK = BelegartenData.GetQuellBelegartenVK(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()).ToList();
                _erfassungsart = Erfassungsart.VK;
            }
            else if (_historiemodus == HistorieModus.InVK ||
                _historiemodus == HistorieModus.ZusatzposVK ||
                _historiemodus == HistorieModus.VersteckParameterEK)
            {
                _zielBelegartenEK = BelegartenData.GetZielBelegartenEK(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()).ToList();
                _quellBelegartenEK = BelegartenData.GetQuellBelegartenEK(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction()).ToList();
                _erfassungsart = Erfassungsart.EK;
            }            

            // Receives messages from the license check in Validate as well as from Validate's own
            // checks.
            _errors = new ApplicationStateInfo();
            return;
        }

        #endregion //ctors

        #region Public Methods

        public bool Validate()
        {
            return Validate(String.Empty);
        }
        /// <summary>
        /// Returns at once when the license check fails, so no later check runs. After that each
        /// check can only set valid to false, so one call reaches every remaining check. Only a
        /// missing mode and an empty target list in the InVK or InEK modes add a message; an empty
        /// source list or an unmatched Kennzeichen makes the result false silently.
        /// belegkennzeichen is only compared in the two VersteckParameter modes.
        /// </summary>
        public bool Validate(String belegkennzeichen)
        {
            bool valid = true;

            //Lizenzvalidierung
            valid = Security.LicValid(_mandant, 12, "Artikelschnellerfassung", 1, true, false, true, _errors);
            if (!valid)
                return valid;
            
            //Historiemodus übergeben?
            if (_historiemodus == HistorieModus.None)
            {
                valid = false;
                _errors.Add(new ApplicationStateInfoItem(2502012, "Kein Historie-Modus ausgewählt bzw. übergeben!", "HistorieManager-Validation", ApplicationStateSeverity.Error));
            }


            //Source-Belegart
            switch (_erfassungsart)
            {
                case Erfassungsart.EK:
                    if (_quellBelegartenEK.Count() == 0)
                        valid = false;
                    //Target-Belegart
                    if (_historiemodus == HistorieModus.InVK)
                    {
                        if (_zielBelegartenEK.Count() == 0)
                        {
                            valid = false;
                            _errors.Add(new ApplicationStateInfoItem(2502012, "Es wurden keine Einkaufsbelegarten als Zielbelegart konfiguriert!", "HistorieManager-Validation", ApplicationStateSeverity.Error));
                        }                            
                    }
                    else if (_historiemodus == HistorieModus.VersteckParameterEK)
                    {
                        if (_zielBelegartenEK.Count() == 0)
                            valid = false;

                        // belegkennzeichen must equal the Kennzeichen of at least one EK target
                        // type; with targets whose Kennzeichen are A and B, passing C makes the
                        // result false even though the list is not empty.
                        if (!_zielBelegartenEK.Any(p => p.Kennzeichen == belegkennzeichen))
                            valid = false;
                    }
                    break;
                case Erfassungsart.VK:
                    if (_quellBelegartenVK.Count() == 0)
                        valid = false;
                    //Target-Belegart
                    if (_historiemodus == HistorieModus.InEK)
                    {
                        if (_zielBelegartenVK.Count() == 0)
                        {
                            valid = false;
                            _errors.Add(new ApplicationStateInfoItem(2502012, "Es wurden keine Verkaufsbelegarten als Zielbelegart konfiguriert!", "HistorieManager-Validation", ApplicationStateSeverity.Error));
                        }
                    }
                    else if (_historiemodus == HistorieModus.VersteckParameterVK)
                    {
                        if (_zielBelegartenVK.Count() == 0)
                            valid = false;

                        // Same rule on the VK side: at least one VK target type must have a
                        // Kennzeichen equal to belegkennzeichen.
                        if (!_zielBelegartenVK.Any(p => p.Kennzeichen == belegkennzeichen))
                            valid = false;
                    }                    
                    break;
            }            

            return valid;
        }

        /// <summary>
        /// Only replaces the in-memory list with an empty one; stored rows are left as they are.
        /// </summary>
        public void Prepare()
        {
            _historiePositionen = new List<HistoriePositionen>();                                           
            return;
        }
        public void Prepare(string kto)
        {
            Prepare(kto, string.Empty, 0);
            return;
        }
        public void Prepare(string artikelnummer, int auspraegungId)
        {
            Prepare(string.Empty, artikelnummer, auspraegungId);
            return;
        }

        /// <summary>
        /// The shorter overloads call this one with an empty string for kto or artikelnummer and 0
        /// for auspraegungId when they omit those criteria. The order is delete, query, insert. If
        /// Erfassungsart is neither side, the delete still runs but the method returns before the
        /// query, so HistoriePositionen keeps its old contents and nothing is inserted.
        /// </summary>
        public void Prepare(string kto, string artikelnummer, int auspraegungId)
        {
            TraceLog.LogVerbose("HistorieManager.Prepare BEGIN");
            try
            {
                
                // Removes the rows stored for this mandant and connection id before the query
                // runs, so the insert below does not add to rows left by an earlier Prepare.
                HistorieData.Delete(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, _connId);
              
                if (_erfassungsart == Erfassungsart.VK)
                    _historiePositionen = HistorieData.GetHistorieVK(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                                                      _mandant.Id, _connId, kto, artikelnummer, auspraegungId, AnzahlMonate, _historiemodus).ToList();
                else if (_erfassungsart == Erfassungsart.EK)
                    _historiePositionen = HistorieData.GetHistorieEK(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                                                      _mandant.Id, _connId, kto, artikelnummer, auspraegungId, AnzahlMonate, _historiemodus).ToList();
                else return;

                // Stores the list just queried so that a later Load, for the same mandant and
                // connection id, can read it back.
                HistorieData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, _historiePositionen);

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is logged and then passed on to the caller, as in the Update and
                // Save methods below.
                throw ex;
            }
            return;
        }

        private void PrepareHistorieList()
        {
            List<HistoriePositionen> newList = new List<HistoriePositionen>();

            ManPropErweiterungenMengeVKPos ecManPropMengeVKPos = (ManPropErweiterungenMengeVKPos)HistorieHelper.GetManPropErweiterungenMengeVKPosition(_mandant);

            foreach (HistoriePositionen hp in _historiePositionen)
            {
                decimal calculatedMengeVK = 0;

                if (hp.Erfassungsart == (int)Erfassungsart.EK)
                {
                    decimal calculatedMengeVP = 0;
                    int intPreisHerkunft = 0;
                    Preise.GetEKEinzelpreis(_mandant, hp.Artikelnummer, hp.AuspraegungID, hp.A0Empfaenger, 1.0m, ref calculatedMengeVK, ref calculatedMengeVP, ref intPreisHerkunft);
                }
                else if (hp.Erfassungsart == (int)Erfassungsart.VK)
                {
                }

                newList.Add(hp);
            }

            _historiePositionen.Clear();
            _historiePositionen.AddRange(newList);

            return;
        }

        /// <summary>
        /// Replaces HistoriePositionen with the rows stored for this mandant and connection id,
        /// typically those written by Prepare.
        /// </summary>
        public void Load()
        {
            TraceLog.LogVerbose("HistorieManager.Load BEGIN");
            try
            {
                _historiePositionen = HistorieData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                                         _mandant.Id, _connId).ToList();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            return;
        }

        /// <summary>
        /// Same as Load(), but the article number, match code, document date and sort order are
        /// passed to HistorieData.Get, which applies them; a null belegdatum is passed on
        /// unchanged.
        /// </summary>
        public void Load(string artikelnummer, string artikelMatchcode, DateTime? belegdatum, string sortierung)
        {
            TraceLog.LogVerbose("HistorieManager.Load BEGIN");
            try
            {
                _historiePositionen = HistorieData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                                       _mandant.Id, _connId, artikelnummer, artikelMatchcode, belegdatum, sortierung).ToList();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            return;
        }

        /// <summary>
        /// Sends only positions whose MengeEingabe is above zero: with entered quantities 0, 2 and
        /// -1, only the position with 2 is written. Positions left out are not sent, so their
        /// stored rows are not updated by this call.
        /// </summary>
        public void Update()
        {       
            try
            {
                HistorieData.Update(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                               _mandant.Id, _historiePositionen.Where(p => p.MengeEingabe > 0).ToList());

            }
            catch (Exception ex)
            {
                // Errors are logged and then passed on to the caller. The same holds for the save
                // methods below.
                TraceLog.LogException(ex);
                throw ex;
            }
            return;  
        }

        /// <summary>
        /// Writes one quantity straight to the stored row with this position id, scoped by mandant
        /// and connection id, without touching HistoriePositionen; call Load afterwards to see the
        /// change in memory.
        /// </summary>
        public void SavePositionMenge(int id, decimal menge)
        {
            try
            {
                HistorieData.SavePositionMenge(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                               _mandant.Id, _connId, id, menge);

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            return;
        }

        /// <summary>
        /// Same as SavePositionMenge, but the value goes to the VP quantity of the stored row.
        /// </summary>
        public void SavePositionMengeVP(int id, decimal menge)
        {
            try
            {
                HistorieData.SavePositionMengeVP(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(),
                                               _mandant.Id, _connId, id, menge);

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            return;
        }

        /// <summary>
        /// Calls HistorieData.Insert, as Prepare does, with the list given by the caller rather
        /// than HistoriePositionen, and runs no delete first; the in-memory list is not changed.
        /// </summary>
        public void Update(List<HistoriePositionen> historiePositionen)
        {
            try
            {
                HistorieData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, historiePositionen);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            return;
        }        

        #endregion //Public Methods
    }
}
