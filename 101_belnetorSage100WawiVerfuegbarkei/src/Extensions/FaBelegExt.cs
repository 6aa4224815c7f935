using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions
{
    /// <summary>
    /// Extensions for the pps Klassen: Beleg und Belegposition
    /// </summary>
    public static class FaBelegExt
    {
        /// <summary>
        /// Only material lines count here; lines with Materialteileart "IT" are excluded, and
        /// IsDirtyVerfuegbarkeit applies the same filter.
        /// </summary>
        public static IEnumerable<BelegPosition> PositionenMaterial(this Beleg beleg)
        {
            return beleg.Positionen.Where(x => x.RessourceTyp == "MA" && x.Materialteileart != "IT");
        }
        /// <summary>
        /// The whole dictionary is stored on the document so that GetVerfuegbarkeitManager can find
        /// it again under "talraVanManager".
        /// </summary>
        public static void SetVerfuegbarkeitManager(this Beleg beleg, Dictionary<string, IPpsVerfuegbarkeitManager> mgrList)
        {
            beleg.GarritixProperties.ObjectValues["talraVanManager"] = mgrList;
        }

        /// <summary>
        /// Returns null when no manager list was attached. Throws KeyNotFoundException if the list
        /// lacks the "VerfuegarbeitkeitManagerDefault" key.
        /// </summary>
        public static IPpsVerfuegbarkeitManager GetVerfuegbarkeitManager(this Beleg beleg)
        {
            if (!beleg.GarritixProperties.ExistParameter("talraVanManager"))
                return null;

            Dictionary<string, IPpsVerfuegbarkeitManager> mgrList = (Dictionary<string, IPpsVerfuegbarkeitManager>) beleg.GarritixProperties.ObjectValues["talraVanManager"];
            return mgrList["VerfuegarbeitkeitManagerDefault"];
        }

        /// <summary>
        /// Returns an empty string when the user field "USER_Standort" is not defined on the
        /// document.
        /// </summary>
        public static string Standort(this Beleg beleg)
        {
            if (beleg.UserDefinedFields.Contains("USER_Standort"))
                return ConversionHelper.ToString(beleg.UserDefinedFields["USER_Standort"].Value);

            return "";
        }

        /// <summary>
        /// Snapshots the open production quantity and the demand date once per line. Later calls
        /// return at once, so values change on the line after the first call are not seen.
        /// </summary>
        public static void InitializeVerfuegbarkeitValues(this BelegPosition pos, Mandant man)
        {
            // Creates the flag as false on first use so the read below always finds the key.
            if (!pos.GARRITIXProperties.ExistParameter("talraVanInitialized"))
                pos.GARRITIXProperties.ShortValues["talraVanInitialized"] = ConversionHelper.ToDBBoolean(false);

            if (ConversionHelper.ToBoolean(pos.GARRITIXProperties.ShortValues["talraVanInitialized"]))
                return;

            decimal menge = 0M;

            var posBel = EntityData.GetFaBelegPositionItem(man, pos.BelegPositionsHandle, pos.BelegHandle);

            if (posBel != null)
            {
                // Open quantity is planned minus actual, both converted to base units. For
                // example, planned 10 and actual 4 gives 6. Overproduction is clamped to 0.
                menge = pos.GetMengenCalculator(man).GetMengeBasis(posBel.FertigungmengeValue, ArtikelMengenart.Bedarfsmenge) - pos.GetMengenCalculator(man).GetMengeBasis(posBel.IstmengeValue, ArtikelMengenart.Bedarfsmenge);
                if (menge <= 0)
                    menge = 0;
            }

            pos.GARRITIXProperties.ShortValues["talraVanInitialized"] = ConversionHelper.ToDBBoolean(true);
            pos.GARRITIXProperties.DecimalValues["talraVanFertigungmengeOffen"] = menge;
            // The date is stored as a string holding the Int64 from ToBinary. BedarfsterminLoaded
            // reverses this with Convert.ToInt64 and FromBinary.
            pos.GARRITIXProperties.StringValues["talraVanBedarfsterminLoaded"] = pos.Bedarfstermin.ToBinary().ToString();
        }

        /// <summary>
        /// Returns the demand date as it was when first initialised. A new line (handle 0) has no
        /// stored state, so its current date is returned.
        /// </summary>
        public static DateTime BedarfsterminLoaded(this BelegPosition pos, Mandant man)
        {
            pos.InitializeVerfuegbarkeitValues(man);

            if (pos.BelegPositionsHandle == 0)
                return pos.Bedarfstermin;

            if (!pos.GARRITIXProperties.ExistParameter("talraVanBedarfsterminLoaded"))
                throw new ArgumentNullException("talraVanBedarfsterminLoaded");

            return DateTime.FromBinary(Convert.ToInt64(pos.GARRITIXProperties.StringValues["talraVanBedarfsterminLoaded"]));
        }
        /// <summary>
        /// Writes a key that no method in this class reads back.
        /// </summary>
        public static void SetFertigungmengeLoaded(this BelegPosition pos, decimal menge)
        {
            pos.GARRITIXProperties.DecimalValues["talraVanFertigungmengeLoaded"] = menge;
        }
        public static decimal FertigungmengeBasis(this BelegPosition pos, Mandant man)
        {
            return pos.GetMengenCalculator(man).GetMengeBasis(pos.Fertigungsmenge, ArtikelMengenart.Bedarfsmenge);
        }
        public static decimal FertigungmengeBasisRest(this BelegPosition pos, Mandant man)
        {
            // Unlike FertigungmengeOffen this uses the line's current values and may turn
            // negative.
            return pos.GetMengenCalculator(man).GetMengeBasis(pos.Fertigungsmenge, ArtikelMengenart.Bedarfsmenge) - pos.GetMengenCalculator(man).GetMengeBasis(pos.IstMenge, ArtikelMengenart.Bedarfsmenge);
        }
        /// <summary>
        /// A new line (handle 0) is taken as having no open quantity.
        /// </summary>
        public static decimal FertigungmengeOffen(this BelegPosition pos, Mandant man)
        {
            pos.InitializeVerfuegbarkeitValues(man);

            if (pos.BelegPositionsHandle == 0)
                return decimal.Zero;

            if (!pos.GARRITIXProperties.ExistParameter("talraVanFertigungmengeOffen"))
                throw new ArgumentNullException("talraVanFertigungmengeOffen");

            return ConversionHelper.ToDecimal(pos.GARRITIXProperties.DecimalValues["talraVanFertigungmengeOffen"]);
        }
        /// <summary>
        /// A line with no coverage link always counts for disposition. A linked line counts only if
        /// it is already saved (handle &gt; 0) and the link says so.
        /// </summary>
        public static bool MitDispoWirkung(this BelegPosition pos, Mandant man)
        {
            var deckerRef = BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, pos, false);
            if (deckerRef == null)
                return true;

            if (pos.BelegPositionsHandle > 0)
                return deckerRef.MitDispoWirkung;
            else 
                return false;
        }

        /// <summary>
        /// The load flag picks a second slot, so two references can be kept per line. This getter
        /// is not an extension method, unlike its setter.
        /// </summary>
        internal static BedarfsDeckerRefItem GetBedarfsDeckerRefItem(BelegPosition pos, bool load)
        {
            string parameterRef = "talraVanBedarfsDeckerRef";
            if (load)
                parameterRef = "talraVanBedarfsDeckerRefLoad";

            if (pos.GARRITIXProperties.ExistParameter(parameterRef))
            {
                if (pos.GARRITIXProperties.ObjectValues[parameterRef] == null)
                    return null;

                return (BedarfsDeckerRefItem)pos.GARRITIXProperties.ObjectValues[parameterRef];
            }
            else
                return null;
        }
        public static void SetBedarfsDeckerRefItem(this BelegPosition pos, BedarfsDeckerRefItem deckerRef, bool load)
        {
            string parameterRef = "talraVanBedarfsDeckerRef";
            if (load)
                parameterRef = "talraVanBedarfsDeckerRefLoad";

            pos.GARRITIXProperties.ObjectValues[parameterRef] = deckerRef;
        }
        /// <summary>
        /// The record is fetched once and then cached on the line. For a new line an empty item is
        /// returned and nothing is cached.
        /// </summary>
        public static Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegePositionenItem BelegPositionDetails(this BelegPosition pos, Mandant man)
        {
            if (pos.BelegPositionsHandle == 0)
                return new Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegePositionenItem();

            if (!pos.GARRITIXProperties.ExistParameter("talraVanBelegPositionDetails"))
                pos.GARRITIXProperties.ObjectValues["talraVanBelegPositionDetails"] = EntityData.GetFaBelegPositionItem(man, pos.BelegPositionsHandle, pos.BelegHandle);

            return (Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegePositionenItem) pos.GARRITIXProperties.ObjectValues["talraVanBelegPositionDetails"];
        }
        /// <summary>
        /// Quantity counts as reserved only for a saved line on a document that is already
        /// scheduled. It is planned minus actual, and never below zero.
        /// </summary>
        public static decimal MengeReservedByVerfuegbarkeit(this BelegPosition pos, Mandant man, Beleg beleg)
        {
            if (pos.BelegPositionsHandle == 0)
                return 0;

            if (!beleg.IstEingelastet)
                return 0;

            var ppsPosItem = BelegPositionDetails(pos, man);
            decimal menge = pos.GetMengenCalculator(man).GetMengeBasis(ppsPosItem.FertigungmengeValue, ArtikelMengenart.Bedarfsmenge) - pos.GetMengenCalculator(man).GetMengeBasis(ppsPosItem.IstmengeValue, ArtikelMengenart.Bedarfsmenge);
            if (menge < decimal.Zero)
                menge = decimal.Zero;

            return menge;
        }
        /// <summary>
        /// Unlike MengeReservedByVerfuegbarkeit, this uses the line's current planned quantity
        /// against the stored actual quantity, and the document status does not matter.
        /// </summary>
        public static decimal Menge2ReserveByVerfuegbarkeit(this BelegPosition pos, Mandant man)
        {
            if (pos.BelegPositionsHandle == 0)
                return pos.GetMengenCalculator(man).GetMengeBasis(pos.Fertigungsmenge, ArtikelMengenart.Bedarfsmenge);

            var ppsPosItem = BelegPositionDetails(pos, man);
            decimal menge = pos.FertigungmengeBasis(man) - pos.GetMengenCalculator(man).GetMengeBasis(ppsPosItem.IstmengeValue, ArtikelMengenart.Bedarfsmenge);
            if (menge < decimal.Zero)
                menge = decimal.Zero;

            return menge;
        }
        /// <summary>
        /// Only material lines with a positive production quantity are taken into account.
        /// </summary>
        public static bool IsDirtyVerfuegbarkeit(this BelegPosition pos)
        {
            if (pos.RessourceTyp != "MA")
                return false;

            if (pos.Materialteileart == "IT")
                return false;

            if (pos.Fertigungsmenge <= 0)
                return false;

            return true;
        }
        public static IEnumerable<BelegPosition> GetDirtyVerfuegbarkeitPositionen(this Beleg beleg)
        {
            return beleg.PositionenMaterial().Where(x => x.IsDirtyVerfuegbarkeit());
        }
        public static void RemoveEmptyVerursacher(this Beleg beleg)
        {
            // Iterating backwards keeps indexes valid while entries are removed.
            for (int i = beleg.VerursacherCollection.Count - 1; i >= 0; i--)
            {
                BelegVerursacher verursacher = beleg.VerursacherCollection[i];

                if (verursacher.MengeBasis <= decimal.Zero)
                    beleg.VerursacherCollection.RemoveAt(i);
            }
        }

        /// <summary>
        /// Assigns and persists a new GUID when none is present. Without a Bag the result is an
        /// empty string and nothing is stored.
        /// </summary>
        public static string BelPosUuid(this BelegPosition pos)
        {
            string val = String.Empty;
            
            if (pos.Bag != null)
            {
                if (pos.Bag.ExistParameter("$uuid"))
                    val = pos.Bag.StringValues["$uuid"];
                
                if (string.IsNullOrWhiteSpace(val))
                {
                    val = Guid.NewGuid().ToString();
                    pos.Bag.StringValues["$uuid"] = val;
                }
            }

            return val;
        }
    }
}
