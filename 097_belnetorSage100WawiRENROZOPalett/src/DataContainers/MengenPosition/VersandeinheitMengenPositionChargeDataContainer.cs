/*
 * Converts one batch entry of a Versandeinheit quantity position between its business object, a
 * DataContainer and a PalettePosChargeItem. Each public conversion method ends in one of two
 * private routines. FillDto copies the client infos, encodes Charge as the single key, and writes
 * Charge, Menge and MengeNks as fields. FillBoIntern reads the same names back in the same order.
 * The PalettePosChargeItem methods build or unpack an intermediate business object so that they
 * reuse these two routines, and both routines log any exception with its stack trace before
 * rethrowing it.
 */
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition
{
    #region VersandeinheitChargeDataContainer

    /// <summary>
    /// Fields live under the names Charge, Menge and MengeNks, and FillDto and FillBoIntern must
    /// use the same names in both directions for a round trip to keep its values.
    /// </summary>
    public class VersandeinheitMengenPositionChargeDataContainer : DataContainer
    {
        #region "Constructors"

        public VersandeinheitMengenPositionChargeDataContainer()
            : base()
        {
        }

        public VersandeinheitMengenPositionChargeDataContainer(DataContainer dc)
            : base(dc)
        {
        }

        #endregion
        #region "Static Helper Methods"

        /// <summary>
        /// Fill a new VersandeinheitChargeDataContainer from a BO.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        /// <returns></returns>
        public static VersandeinheitMengenPositionChargeDataContainer ToDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge item)
        {
            // Starting from a freshly constructed container means FillDto sets the key, the
            // version stamp and every field on a container that holds no earlier values.
            var dc = new VersandeinheitMengenPositionChargeDataContainer();
            dc.FillDataContainer(man, item);
            return dc;
        }

        public static VersandeinheitMengenPositionChargeDataContainer ToDataContainer(Mandant man, belnetor.RENROZO.Paletten.PalettePosChargeItem item, short mengeNks)
        {
            // The item supplies Charge and Menge, and the caller supplies the decimal places as
            // mengeNks. The intermediate business object sends the item through the same FillDto
            // path as stored data. For example, Charge "A1", Menge 2.5 and mengeNks 2 give a
            // container keyed by "A1" with fields Charge "A1", Menge 2.5 and MengeNks 2.
            var vmepc = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge(man)
            {
                Charge = item.Charge,
                Menge = item.Menge,
                MengeNks = mengeNks
            };

            return ToDataContainer(man, vmepc);
        }

        public void FillDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo)
        {
            FillDto(man, this, bo);
        }

        public static void FillDataContainer(Mandant man, VersandeinheitMengenPositionChargeDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo)
        {
            FillDto(man, dto, bo);
        }

        public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge FromDataContainer(Mandant man)
        {
            var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge(man);
            FillBoIntern(man, bo, this);
            return bo;
        }

        public belnetor.RENROZO.Paletten.PalettePosChargeItem FromDataContainer2(Mandant man)
        {
            var vmepc = FromDataContainer(man);

            // Only Charge and Menge are copied into the palette item, so the MengeNks value read
            // from the container does not appear in the result.
            return new belnetor.RENROZO.Paletten.PalettePosChargeItem
            {
                Charge = vmepc.Charge,
                Menge = vmepc.Menge
            };
        }

        public static void FillBo(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo, VersandeinheitMengenPositionChargeDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        #endregion

        #region "Constants zum Zugriff auf die Felder"

        /// <summary>
        /// KeyField1 names both the encoded key column and the data field that holds the batch, so
        /// FillDto writes Charge under this one name and FillBoIntern reads it back under it.
        /// </summary>
        internal const string KeyField1 = "Charge"; internal const string KeyField2 = ""; internal const string KeyField3 = ""; internal const string KeyField4 = ""; internal const string KeyField5 = "";

        #endregion        
        #region "DataContainer <-> BO"

        /// <summary>
        /// BO to DataContainer
        /// </summary>
        /// <param name="dto">DataContainer</param>
        /// <param name="bo">BO</param>

        // Kopiert anhand der verknüpften Objekte
        private static void FillDto(Mandant man, VersandeinheitMengenPositionChargeDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo)
        {
            try
            {
                // ClientInfos kopieren
                var bag = bo.Bag;
                // The client infos are copied first and the key comes next. A null or empty Charge
                // is encoded as an array holding one empty string, so the encoded key has exactly
                // one element in either case.
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // Schlüsselfelder des BO zusammensetzen
                dto.KeyValue = DataContainerHelper.EncodeKeys(
                     // Primärschlüssel
                     string.IsNullOrEmpty(bo.Charge) ? new string[] { "" } : new string[] { bo.Charge });

                // VersionStamp für neuen DataContainer (8 Bytes 0)
                dto.VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();


                // Daten des DataContainers füllen
                dto.Fill(KeyField1, bo.Charge);
                // Menge and MengeNks are keyed by nameof on the business object properties.
                // Renaming a property therefore renames the container field, and FillBoIntern,
                // which uses the same nameof, stays in step.
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge.Menge), bo.Menge);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge.MengeNks), bo.MengeNks);

                // Kindobjekte und Listen behandeln
                FillDataContainerChildren(man, dto, bo);
            }
            catch (Exception e)
            {
                // The message and stack trace are logged, and the bare throw rethrows the original
                // exception with its stack intact for the caller.
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + e.StackTrace);
                throw;
            }
        }

        private static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo, VersandeinheitMengenPositionChargeDataContainer dto)
        {
            try
            {
                // Schlüsselfelder des BO mit aus dem DataContainer KeyValue
                // zurückzugewinnen.
                {
                    // ClientInfos kopieren
                    var bag = bo.Bag;
                    DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                    string[] keyVal = DataContainerHelper.DecodeKeys(dto.KeyValue);
                    // A null or empty decoded key leaves Charge untouched here. The Charge field
                    // read just after this block replaces the value in any case, so the data field
                    // decides the final Charge.
                    if (keyVal != null && keyVal.Length >= 1) 
                    {
                        // Primärschlüssel
                        bo.Charge = keyVal[0];
                    }
                }

                // Daten aus dem DataContainer übernehmen
                bo.Charge = Conversion.ToString(dto[KeyField1]);
                // The conversions to decimal and Int16 match the types that the business object
                // properties accept, and they mirror the values FillDto wrote under the same
                // nameof keys.
                bo.Menge = Conversion.ToDecimal(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge.Menge)]);
                bo.MengeNks = Conversion.ToInt16(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge.MengeNks)]);

                // Kindobjekte und Listen behandeln
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception e)
            {
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + e.StackTrace);
                throw;
            }
        }

        // Objekte aus BO in den DataContainer kopieren
        private static void FillDataContainerChildren(Mandant man, VersandeinheitMengenPositionChargeDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo)
        {
        }

        // Objekte vom DataContainer in das BO kopieren
        private static void FillFromDataContainerChildren(Mandant man, VersandeinheitMengenPositionChargeDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionCharge bo)
        {
        }

        #endregion
    }

    #endregion
}
