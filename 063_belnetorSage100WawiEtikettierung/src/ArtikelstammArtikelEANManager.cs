/*
 * Reads single EAN rows of abaArtikelEAN for one client. GetItem loads a row by article, variant
 * id and EAN through a parameterized command and returns an item with Base64-encoded key and
 * version stamp, or a placeholder item when no row matches. GetTemplate, GetList and Delete return
 * new empty lists, and Update returns null.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public class ArtikelstammArtikelEANManager
    {
        #region Variables
        private Mandant _mandant;
        /// <summary>
        /// GetItem records each exception here before rethrowing it; no member here reads it.
        /// </summary>
        private ApplicationStateInfo _errors;
        #endregion Variables

        #region Ctor
        /// <summary>
        /// Ctor
        /// </summary>
        public ArtikelstammArtikelEANManager(Mandant mandant)
        {
            _mandant = mandant;
            _errors = new ApplicationStateInfo();
        }
        #endregion Ctor

        #region Methods
        /// <summary>
        /// GetTemplate
        /// </summary>
        public List<ArtikelstammArtikelEANItem> GetTemplate()
        {
            return new List<ArtikelstammArtikelEANItem>();
        }

        /// <summary>
        /// GetItem
        /// </summary>
        public ArtikelstammArtikelEANItem GetItem(string artikelnummer, int auspraegungId, string eannummer)
        {
            try
            {
                var item = new ArtikelstammArtikelEANItem();
                // The READUNCOMMITTED hint reads without waiting for locks, so the result can
                // include changes that are not yet committed.
                var commandText = "SELECT * FROM abaArtikelEAN WITH(READUNCOMMITTED) WHERE Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungId = @AuspraegungId AND EANNummer = @EANNummer";

                var command = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(commandText);
                command.AppendInParameter("Mandant", typeof(int), _mandant.Id);
                command.AppendInParameter("Artikel", typeof(string), artikelnummer);
                command.AppendInParameter("AuspraegungId", typeof(int), auspraegungId);
                command.AppendInParameter("EANNummer", typeof(string), eannummer);
                using (var reader = command.ExecuteReader())
                {
                    // When no row matches, the item gets a fresh Guid, the client id as its Base64
                    // key and a Base64 "0" as its version stamp.
                    if (!reader.HasRows)
                    {
                        item.Mandant = _mandant.Id;
                        item.KeyValue = _mandant.Id.ToString().Base64Encode();
                        item.UuidValue = Guid.NewGuid().ToString();
                        item.VersionStamp = string.Format("0").Base64Encode();
                    }

                    // Each row read overwrites the same item, so if several rows match, the last
                    // one read wins.
                    while(reader.Read())
                    {
                        item.Mandant = _mandant.Id;
                        item.Artikelnummer = reader.GetString("Artikel");
                        item.AuspraegungId = reader.GetInt32("AuspraegungId");
                        item.EANNummer = reader.GetString("EANNummer");
                        item.Nummer = reader.GetInt32("Wert");
                        // The version stamp is read as a decimal, turned into text and then
                        // Base64-encoded.
                        item.VersionStamp = reader.GetDecimal("Versionstamp").ToString().Base64Encode();
                        item.UuidValue = Guid.NewGuid().ToString();
                        // The key joins article, variant id and EAN with "::" before encoding, for
                        // example "A100::0::4000000000017".
                        item.KeyValue = string.Format("{0}::{1}::{2}", item.Artikelnummer, item.AuspraegungId, item.EANNummer).Base64Encode();
                    }
                }
                return item;
            }
            catch (Exception ex)
            {
                _errors.AppendException(ex);
                // A bare throw rethrows the exception with its original stack trace.
                throw;
            }
        }

        /// <summary>
        /// GetList
        /// </summary>
        public List<ArtikelstammArtikelEANItem> GetList(string artikelnummer, int auspraegungId)
        {
            return new List<ArtikelstammArtikelEANItem>();
        }

        /// <summary>
        /// Update
        /// </summary>
        public ArtikelstammArtikelEANItem Update(ArtikelstammArtikelEANItem artikelstammArtikelEANItem)
        {
            var connection = _mandant.MainDevice.RealConnection();
            var transaction = _mandant.MainDevice.RealTransaction();

            try
            {

            }
            catch(Exception ex)
            {
                TraceLog.LogException(ex);
            }
            return null;
        }

        /// <summary>
        /// Delete
        /// </summary>
        public List<ArtikelstammArtikelEANItem> Delete(ArtikelstammArtikelEANItem artikelstammArtikelEANItem)
        {
            return new List<ArtikelstammArtikelEANItem>();
        }
        #endregion Methods
    }
}
