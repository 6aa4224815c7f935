/*
 * Converts a Versandeinheit quantity position between its business object and a DataContainer,
 * including two child lists whose entries are delegated to the batch and serial number container
 * classes. FillDto encodes CollectionKey as the single key, then writes the JSON texts, the base,
 * Handelseinheit and Verbrauchereinheit quantities, and the batch and serial flags and texts. It
 * then rebuilds the Chargen and Seriennummern sets from the business object lists. FillBoIntern
 * reads the same field names back and rebuilds both lists, skipping children marked Deleted. It
 * then regenerates ChargenText and SeriennummernText from the rebuilt lists. Both routines log and
 * rethrow any exception.
 */
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Linq;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition
{
    #region VersandeinheitDataContainer

    /// <summary>
    /// Besides its flat fields, the container owns two child sets stored under the literal names
    /// Chargen and Seriennummern. The property accessors and FillDataContainerChildren must use
    /// identical strings for these names.
    /// </summary>
    public class VersandeinheitMengenPositionDataContainer : DataContainer
    {
        #region "Constructors"

        public VersandeinheitMengenPositionDataContainer()
            : base()
        {
            // Both child sets are created at once, so FillDataContainerChildren can clear and
            // refill them through the properties without checking for null.
            Chargen = new DataContainerSet<VersandeinheitMengenPositionChargeDataContainer>();
            Seriennummern = new DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer>();
        }

        public VersandeinheitMengenPositionDataContainer(DataContainer dc)
            : base(dc)
        {
            // A set is created only when the container passed in yields none under that name, so
            // any children it already carries are kept.
            if (Chargen == null) Chargen = new DataContainerSet<VersandeinheitMengenPositionChargeDataContainer>();
            if (Seriennummern == null) Seriennummern = new DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer>();
        }

        #endregion
        #region "Static Helper Methods"

        /// <summary>
        /// Fill a new VersandeinheitDataContainer from a BO.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        /// <returns></returns>
        public static VersandeinheitMengenPositionDataContainer ToDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition item)
        {
            // Filling a freshly constructed container means both child sets start empty before
            // FillDataContainerChildren adds the business object's entries.
            var dc = new VersandeinheitMengenPositionDataContainer();
            dc.FillDataContainer(man, item);
            return dc;
        }

        public void FillDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo)
        {
            FillDto(man, this, bo);
        }

        public static void FillDataContainer(Mandant man, VersandeinheitMengenPositionDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo)
        {
            FillDto(man, dto, bo);
        }

        public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition FromDataContainer(Mandant man)
        {
            var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition(man);
            FillBoIntern(man, bo, this);
            return bo;
        }

        public static void FillBo(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo, VersandeinheitMengenPositionDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        #endregion

        #region "Constants zum Zugriff auf die Felder"

        /// <summary>
        /// CollectionKey serves both as the single encoded key and as a data field, in the same way
        /// that Charge does for the batch container.
        /// </summary>
        internal const string KeyField1 = "CollectionKey"; internal const string KeyField2 = ""; internal const string KeyField3 = ""; internal const string KeyField4 = ""; internal const string KeyField5 = "";

        #endregion
        #region "Properties"

        #region "Kolllektionsobjekte"


        public DataContainerSet<VersandeinheitMengenPositionChargeDataContainer> Chargen
        {
            // The child set is read and written under the string Chargen, and
            // FillDataContainerChildren stores the refilled set back under that same string.
            get { return GetChild<DataContainerSet<VersandeinheitMengenPositionChargeDataContainer>>("Chargen"); }
            set { SetChild(value, "Chargen"); }
        }
        public DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer> Seriennummern
        {
            get { return GetChild<DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer>>("Seriennummern"); }
            set { SetChild(value, "Seriennummern"); }
        }

        #endregion

        #endregion
        #region "DataContainer <-> BO"

        /// <summary>
        /// BO to DataContainer
        /// </summary>
        /// <param name="dto">DataContainer</param>
        /// <param name="bo">BO</param>

        // Kopiert anhand der verknüpften Objekte
        private static void FillDto(Mandant man, VersandeinheitMengenPositionDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo)
        {
            try
            {
                // ClientInfos kopieren
                var bag = bo.Bag;
                // The client infos are copied first and the key comes next. A null or empty
                // CollectionKey becomes an array holding one empty string, so the encoded key has
                // exactly one element in either case.
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // Schlüsselfelder des BO zusammensetzen
                dto.KeyValue = DataContainerHelper.EncodeKeys(
                     // Primärschlüssel
                     string.IsNullOrEmpty(bo.CollectionKey) ? new string[] { "" } : new string[] { bo.CollectionKey });

                // VersionStamp für neuen DataContainer (8 Bytes 0)
                dto.VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Daten des DataContainers füllen
                dto.Fill(KeyField1, bo.CollectionKey);
                // Both JSON values are copied as plain strings, and this class does not parse them
                // in either direction.
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengenPositionJson), bo.MengenPositionJson);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengenPositionJsonResult), bo.MengenPositionJsonResult);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.DialogGespeichert), bo.DialogGespeichert);

                //! Fehlermeldung wenn Mengeneinheit fehlt
                var einheitFehltText = string.Empty;
                try
                {
                    // MaskiereText has its own try block. If it throws, TraceLog.LogException logs
                    // the exception, it is rethrown, and the outer catch logs it a second time
                    // before it reaches the caller.
                    einheitFehltText = ErfassungsHelper.MaskiereText(string.Empty, true);
                }
                catch (Exception e)
                {
                    TraceLog.LogException(e);
                    throw;
                }

                //! Grundmenge
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeBasis), bo.MengeBasis);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeBasisNks), bo.MengeBasisNks);

                //! Handelseinheit (SI)
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeartHandelseinheit), bo.MengeartHandelseinheit);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeHandelseinheiten), bo.MengeHandelseinheiten);
                // The unit fields use literal names that differ from the business object
                // properties. MEHandelseinheit is stored as MengeneinheitHandelseinheiten, and
                // FillBoIntern must read back exactly that literal. MengeHandelseinheitNks is also
                // written as a literal, but it equals the property name, which FillBoIntern reads
                // through nameof.
                dto.Fill("MengeneinheitHandelseinheiten", bo.MEHandelseinheit);
                dto.Fill("MengeHandelseinheitNks", bo.MengeHandelseinheitNks);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeHandelseinheitUmrechnung), bo.MengeHandelseinheitUmrechnung);

                //! Verbrauchereinheit (KE)
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeartVerbrauchereinheit), bo.MengeartVerbrauchereinheit);
                // When there is no Verbrauchereinheit Mengeart, the quantity and unit fields are
                // written as null instead of the business object values, while Nks and Umrechnung
                // are still copied. For example, a null Mengeart with MengeVerbrauchereinheiten 12
                // yields a container whose MengeVerbrauchereinheiten field is null.
                if (!bo.MengeartVerbrauchereinheit.HasValue)
                {
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheiten), null);
                    dto.Fill("MengeneinheitVerbrauchereinheiten", null);
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitNks), bo.MengeVerbrauchereinheitNks);
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitUmrechnung), bo.MengeVerbrauchereinheitUmrechnung);
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitenJeHandelseinheit), null);
                    dto.Fill("MengeneinheitVerbrauchereinheitenJeHandelseinheit", null);
                }
                else
                {
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheiten), bo.MengeVerbrauchereinheiten);
                    dto.Fill("MengeneinheitVerbrauchereinheiten", bo.MEVerbrauchereinheit);
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitNks), bo.MengeVerbrauchereinheitNks);
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitUmrechnung), bo.MengeVerbrauchereinheitUmrechnung);
                    dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitenJeHandelseinheit), bo.MengeVerbrauchereinheitenJeHandelseinheit);
                    // The per-Handelseinheit unit field carries the same MEVerbrauchereinheit
                    // value as MengeneinheitVerbrauchereinheiten.
                    dto.Fill("MengeneinheitVerbrauchereinheitenJeHandelseinheit", bo.MEVerbrauchereinheit);
                }

                //! Chargen
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MitChargen), bo.MitChargen);
                // The flags and texts are copied as they stand. When the container is read back,
                // FillFromDataContainerChildren regenerates ChargenText and SeriennummernText from
                // the child lists.
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MitSeriennummern), bo.MitSeriennummern);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.ChargenText), bo.ChargenText);
                dto.Fill(nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.SeriennummernText), bo.SeriennummernText);

                // Kindobjekte und Listen behandeln
                FillDataContainerChildren(man, dto, bo);
            }
            catch (Exception e)
            {
                // The message and stack trace are logged, and the bare throw keeps the original
                // exception and stack for the caller.
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + e.StackTrace);
                throw;
            }
        }

        private static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo, VersandeinheitMengenPositionDataContainer dto)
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
                    // A null or empty decoded key leaves CollectionKey untouched here. The
                    // CollectionKey field read just after this block replaces the value in any
                    // case.
                    if (keyVal != null && keyVal.Length >= 1)
                    {
                        // Primärschlüssel
                        bo.CollectionKey = keyVal[0];
                    }
                }

                // Daten aus dem DataContainer übernehmen
                bo.CollectionKey = Conversion.ToString(dto[KeyField1]);
                bo.MengenPositionJson = Conversion.ToString(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengenPositionJson)]);
                bo.MengenPositionJsonResult = Conversion.ToString(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengenPositionJsonResult)]);
                bo.DialogGespeichert = Conversion.ToBoolean(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.DialogGespeichert)]);

                //! Grundmenge
                bo.MengeBasis = Conversion.ToDecimal(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeBasis)]);
                bo.MengeBasisNks = Conversion.ToInt16(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeBasisNks)]);

                //! Handelseinheit (SI)
                bo.MengeartHandelseinheit = (ArtikelMengenart?)DataContainerTools.GetNullableInt16(dto, nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeartHandelseinheit));
                bo.MengeHandelseinheiten = Conversion.ToDecimal(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeHandelseinheiten)]);
                bo.MengeHandelseinheitNks = Conversion.ToInt16(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeHandelseinheitNks)]);
                bo.MengeHandelseinheitUmrechnung = Conversion.ToDecimal(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeHandelseinheitUmrechnung)]);
                // This reads the literal field name written in FillDto. A mismatch in either
                // string would lose the unit without raising an error here.
                bo.MEHandelseinheit = Conversion.ToString(dto["MengeneinheitHandelseinheiten"]);

                //! Verbrauchereinheit (KE)
                bo.MengeartVerbrauchereinheit = DataContainerTools.GetNullableInt16(dto, nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeartVerbrauchereinheit));
                bo.MengeVerbrauchereinheiten = Conversion.ToDecimal(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheiten)]);
                bo.MEVerbrauchereinheit = Conversion.ToString(dto["MengeneinheitVerbrauchereinheiten"]);
                bo.MengeVerbrauchereinheitNks = Conversion.ToInt16(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitNks)]);
                // The value is read as a nullable decimal and cast to double?. A null stays null,
                // while a value converts to double, so 0.5m becomes 0.5.
                bo.MengeVerbrauchereinheitUmrechnung = (double?)DataContainerTools.GetNullableDecimal(dto, nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitUmrechnung));
                bo.MengeVerbrauchereinheitenJeHandelseinheit = Conversion.ToDecimal(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MengeVerbrauchereinheitenJeHandelseinheit)]);

                //! Chargen
                bo.MitChargen = Conversion.ToBoolean(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MitChargen)]);
                bo.MitSeriennummern = Conversion.ToBoolean(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.MitSeriennummern)]);
                // ChargenText and SeriennummernText read here are later replaced by
                // FillFromDataContainerChildren, which rebuilds them from the child lists.
                bo.ChargenText = Conversion.ToString(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.ChargenText)]);
                bo.SeriennummernText = Conversion.ToString(dto[nameof(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition.SeriennummernText)]);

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
        private static void FillDataContainerChildren(Mandant man, VersandeinheitMengenPositionDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo)
        {
            // Chargen
            {
                var inner = dto.Chargen;
                // This matters when FillDataContainer runs on a container that already holds
                // children. A container filled twice from a business object with 3 batches would
                // otherwise end up holding 6.
                inner.Clear(); // Bei dem Kopier-Verfahren müssen die vorhandenen Elemente entfernt werden

                var boList = bo.Chargen;
                // A null list on the business object leaves the set empty instead of failing, and
                // each entry goes through the batch container's own ToDataContainer.
                if (boList != null)
                    boList.ForEach(p => inner.Add(VersandeinheitMengenPositionChargeDataContainer.ToDataContainer(man, p)));
                // The cleared and refilled set is stored back under the same child name that the
                // Chargen property reads.
                dto.SetChild(inner, "Chargen");
            }

            // Seriennummern
            {
                var inner = dto.Seriennummern;
                // This follows the same clear-and-refill sequence as for Chargen, with each entry
                // delegated to the serial number container.
                inner.Clear(); // Bei dem Kopier-Verfahren müssen die vorhandenen Elemente entfernt werden

                var boList = bo.Seriennummern;
                if (boList != null)
                    boList.ForEach(p => inner.Add(VersandeinheitMengenPositionSeriennummerDataContainer.ToDataContainer(man, p)));
                dto.SetChild(inner, "Seriennummern");
            }
        }

        // Objekte vom DataContainer in das BO kopieren
        private static void FillFromDataContainerChildren(Mandant man, VersandeinheitMengenPositionDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPosition bo)
        {
            // Chargen
            {
                var boList = bo.Chargen;
                // bo.Chargen must be non-null here because Clear is called on it directly. Its
                // earlier entries are dropped, so the container fully decides the list.
                boList.Clear();
                if (dto.Chargen != null)
                    foreach (VersandeinheitMengenPositionChargeDataContainer item in dto.Chargen)
                    {
                        var subbo = item.FromDataContainer(man);
                        // Each child is converted before its state is checked, so a Deleted entry
                        // is converted but never added. For example, three batches with one marked
                        // Deleted leave two in bo.Chargen.
                        if (item.State == DataContainerState.Deleted) continue;
                        boList.Add(subbo);
                    }
                // The text is rebuilt from the list just filled, so it replaces the ChargenText
                // value read from the container in FillBoIntern.
                bo.ChargenText = bo.ToChargenText();
            }

            // Seriennummern
            {
                var boList = bo.Seriennummern;
                // bo.Seriennummern must be non-null, for the same reason as bo.Chargen above, and
                // entries marked Deleted are likewise skipped after conversion.
                boList.Clear();
                if (dto.Seriennummern != null)
                    foreach (VersandeinheitMengenPositionSeriennummerDataContainer item in dto.Seriennummern)
                    {
                        var subbo = item.FromDataContainer(man);
                        if (item.State == DataContainerState.Deleted) continue;
                        boList.Add(subbo);
                    }
                // SeriennummernText is regenerated from the rebuilt list and overrides the value
                // read from the container field.
                bo.SeriennummernText = bo.ToSeriennummernText();
            }
        }

        #endregion
    }

    #endregion
}
