/*
 * Converts a WareneinsatzContainer business object into a transferable data container and back
 * again. Each direction copies the client infos, a three-part key (Artikelnummer, Charge,
 * AuspraegungId) and the timestamp. It then rebuilds the two child lists WareneinsatzIn and
 * WareneinsatzOut item by item through WareneinsatzInOutDataContainer. The public entry points all
 * delegate to FillDto or FillBoIntern, which log any exception with its stack trace and rethrow
 * it. The child sets are stored by name through GetChild/SetChild, and the constructors make sure
 * both sets exist before any fill uses them.
 */
using System;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    public class WareneinsatzDataContainer : DataContainer
    {
        /// <summary>
        /// Names the three key parts; FillDto encodes them and FillBoIntern decodes them in this
        /// same order, as indexes 0, 1 and 2.
        /// </summary>
        internal const string KeyField1 = "Artikelnummer";
        internal const string KeyField2 = "Charge";
        internal const string KeyField3 = "AuspraegungId";

        public WareneinsatzDataContainer()
        {
            WareneinsatzIn = new DataContainerSet<WareneinsatzInOutDataContainer>();
            WareneinsatzOut = new DataContainerSet<WareneinsatzInOutDataContainer>();
        }

        /// <summary>
        /// A child set is created only when the base-built container has none, so
        /// FillDataContainerChildren can call Clear on both sets without a null check.
        /// </summary>
        public WareneinsatzDataContainer(DataContainer dc) : base(dc)
        {
            if (WareneinsatzIn == null) WareneinsatzIn = new DataContainerSet<WareneinsatzInOutDataContainer>();
            if (WareneinsatzOut == null) WareneinsatzOut = new DataContainerSet<WareneinsatzInOutDataContainer>();
        }

        public DataContainerSet<WareneinsatzInOutDataContainer> WareneinsatzIn
        {
            // The name string must match the one FillDataContainerChildren passes to SetChild, or
            // the filled children would not be found here.
            get => GetChild<DataContainerSet<WareneinsatzInOutDataContainer>>("WareneinsatzIn");
            set => SetChild(value, "WareneinsatzIn");
        }

        public DataContainerSet<WareneinsatzInOutDataContainer> WareneinsatzOut
        {
            get => GetChild<DataContainerSet<WareneinsatzInOutDataContainer>>("WareneinsatzOut");
            set => SetChild(value, "WareneinsatzOut");
        }

        public static WareneinsatzDataContainer ToDataContainer(WareneinsatzContainer item)
        {
            var retVal = new WareneinsatzDataContainer();
            retVal.FillDataContainer(item);
            return retVal;
        }

        /// <summary>
        /// The instance and static forms both run the same FillDto logic, so they behave
        /// identically.
        /// </summary>
        public void FillDataContainer(WareneinsatzContainer bo)
        {
            FillDto(this, bo);
        }

        public static void FillDataContainer(WareneinsatzDataContainer dto, WareneinsatzContainer bo)
        {
            FillDto(dto, bo);
        }

        /// <summary>
        /// Returns a new business object; man is handed on to every child's FromDataContainer call.
        /// </summary>
        public WareneinsatzContainer FromDataContainer(Mandant man)
        {
            var retVal = new WareneinsatzContainer();
            FillBoIntern(man, retVal, this);
            return retVal;
        }

        public static void FillBo(Mandant man, WareneinsatzContainer bo, WareneinsatzDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        private static void FillDto(WareneinsatzDataContainer dto, WareneinsatzContainer bo)
        {
            try
            {
                var bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);
                // A null Artikelnummer yields the parts empty, empty, "0", so three parts are
                // always encoded; otherwise, for example, item "A1", batch "B7", variant 3 encode
                // as "A1", "B7", "3".
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Artikelnummer == null
                    ? new[] { string.Empty, string.Empty, "0" }
                    : new[] { bo.Artikelnummer, bo.Charge, bo.AuspraegungId.ToString() });
                // A missing timestamp is replaced by eight zero bytes, so VersionStamp is never
                // null after this method succeeds.
                dto.VersionStamp = bo.Timestamp != null
                    ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode()
                    : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();
                FillDataContainerChildren(dto, bo);
            }
            catch (Exception e)
            {
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + e.StackTrace);
                // A bare throw rethrows the logged exception with its original stack trace.
                throw;
            }
        }

        private static void FillBoIntern(Mandant man, WareneinsatzContainer bo, WareneinsatzDataContainer dto)
        {
            try
            {
                var bag = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);
                var decodedKeys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                // If the key cannot be decoded, the key fields of bo keep their previous values.
                if (decodedKeys != null)
                {
                    bo.Artikelnummer = ConversionHelper.ToString(decodedKeys[0]);
                    bo.Charge = ConversionHelper.ToString(decodedKeys[1]);
                    bo.AuspraegungId = ConversionHelper.ToInt32(decodedKeys[2]);
                }

                // Reverses FillDto's encoding by Base64-decoding and then converting the string to
                // bytes; a null stamp leaves bo.Timestamp untouched.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception e)
            {
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + e.StackTrace);
                throw;
            }
        }

        private static void FillDataContainerChildren(WareneinsatzDataContainer dto, WareneinsatzContainer bo)
        {
            {
                var children = dto.WareneinsatzIn;
                // Clearing first makes repeated fills replace the children instead of appending to
                // them; a null list on bo leaves the set empty.
                children.Clear();
                var boChildren = bo.WareneinsatzIn;
                if (boChildren != null)
                    boChildren.ForEach(item => children.Add(WareneinsatzInOutDataContainer.ToDataContainer(item)));
                // Writes the set back under the same name the property getter reads.
                dto.SetChild(children, "WareneinsatzIn");
            }
            {
                var children = dto.WareneinsatzOut;
                children.Clear();
                var boChildren = bo.WareneinsatzOut;
                if (boChildren != null)
                    boChildren.ForEach(item => children.Add(WareneinsatzInOutDataContainer.ToDataContainer(item)));
                dto.SetChild(children, "WareneinsatzOut");
            }
        }

        private static void FillFromDataContainerChildren(Mandant man, WareneinsatzDataContainer dto,
            WareneinsatzContainer bo)
        {
            // bo.WareneinsatzIn must already exist, because Clear is called on it unconditionally;
            // each item is converted with the same man, and their order is kept.
            var boChildren = bo.WareneinsatzIn;
            boChildren.Clear();
            if (dto.WareneinsatzIn != null)
                foreach (var item in dto.WareneinsatzIn)
                {
                    var boChild = item.FromDataContainer(man);
                    boChildren.Add(boChild);
                }

            // Same rebuild as for WareneinsatzIn, with the same precondition that
            // bo.WareneinsatzOut is not null.
            var boChildren2 = bo.WareneinsatzOut;
            boChildren2.Clear();
            if (dto.WareneinsatzOut != null)
                foreach (var item in dto.WareneinsatzOut)
                {
                    var boChild = item.FromDataContainer(man);
                    boChildren2.Add(boChild);
                }
        }
    }
}
