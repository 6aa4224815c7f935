/*
 * Computes, for one shipping-unit quantity position and its Chargen and Seriennummern child rows,
 * which fields a client must show disabled, hidden or read-only, and stores the result as
 * representation information on the matching data containers. The public entry point first
 * resolves the dirty-flag options from the caller's arguments or the entity's Bag. It then builds
 * the field lists for the position and walks both child container sets, pairing each container
 * with its entity by "$uuid". Each list comes from a Check method that collects mode-specific
 * field names and appends the grid child fields from RepresentationHelper. A Get method joins that
 * list into one string that goes into a RepresentationInformationBuilder. The three static test
 * switches are shared by every call in the process and add fixed field names to the lists when
 * set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;


namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
	/// <remarks><para type="group">Auftragsbestätigung</para><para type="description">Helper-Klasse 
	/// für das Datensegment '<see cref="VersandeinheitMengenPosition">VersandeinheitMengenPosition</see>'.</para></remarks>
	public static class VersandeinheitMengenRepresentationHelper
	{
		#region --- Test values //

		/// <summary>
		/// Process-wide switch read by every Hidden branch below: when true, each Check method adds
		/// its fixed test field names to the hidden list in addition to the normal rules.
		/// </summary>
		public static bool TestHiddenFields = false;
		/// <summary>
		/// Process-wide switch read by every READONLY branch: when true, the fixed test field names
		/// are added before the regular read-only names, so a name such as "CollectionKey" can then
		/// appear twice in the position's list.
		/// </summary>
		public static bool TestReadonlyFields = false;
		/// <summary>
		/// Process-wide switch read by every Disabled branch. The Disabled lists contain field
		/// names only while this is true, apart from what AddGridChildFields returns.
		/// </summary>
		public static bool TestDisabledFields = false;

		#endregion

		/// <summary>
		/// Erstellt den Repräsentationsinformationsstring.
		/// </summary>
		/// <param name="versandeinheitMengenPosition">[in] BE: Entität der Versandeinheit-MengenPosition..</param>
		/// <param name="dataContainer">[in] RT: Datencontainer der Versandeinheit-MengenPosition.</param>
		/// 
        /// <param name="clearOldMessages">[in] true = das Tag 'ClearOldMessages' wird gesetzt.
        /// </param>
        ///  <param name="setDirtyTag">[in] Das Änderungsflag  setzen
        ///  true = das Tag 'SetDirtyTrue' wird gesetzt
        /// Standardwert 'null' = wird aus dem Bag der Entität übernommen
        ///  </param>
        ///  <param name="resetDirtyTag"> [in] Das Änderungsflag zurücksetzen
        ///  true = das Tag 'SetDirtyFalse' wird gesetzt, sofern 'setDirtyTag' nicht true ist
        /// Standardwert 'null' = wird aus dem Bag der Entität übernommen
        ///  </param>
		public static void SetRepresentationInformation(VersandeinheitMengenPosition versandeinheitMengenPosition, VersandeinheitMengenPositionDataContainer dataContainer, 
                                                        bool? clearOldMessages, bool? setDirtyTag=null, bool? resetDirtyTag=null)
        {
            IList<String> tags;

            bool isDirty = false;

            // Collects the tag names that are joined and handed to the builder at the end. It
            // stays empty unless a ClearOldMessages or dirty-flag tag applies.
            tags = new List<string>();

            // With a null entity the Bag is never read, so only explicit caller arguments decide
            // the dirty tags.
            if (versandeinheitMengenPosition != null)
            {
                // A Bag flag only fills in a dirty option the caller left null. An explicit false
                // from the caller wins over SetDirtyTrue=true in the Bag. Example: setDirtyTag
                // null and Bag SetDirtyTrue true gives setDirtyTag = true and, further down, the
                // tag "SetDirtyTrue".
                if (versandeinheitMengenPosition.Bag.ExistParameter("SetDirtyTrue") && ConversionHelper.ToBoolean((object)versandeinheitMengenPosition.Bag.ShortValues["SetDirtyTrue"]))
                {
                    if (!setDirtyTag.HasValue) setDirtyTag = true;
                }
                // Same rule for the reset flag: the Bag's SetDirtyFalse only applies when
                // resetDirtyTag was not passed.
                if (versandeinheitMengenPosition.Bag.ExistParameter("SetDirtyFalse") && ConversionHelper.ToBoolean((object)versandeinheitMengenPosition.Bag.ShortValues["SetDirtyFalse"]))
                {
                    if (!resetDirtyTag.HasValue) resetDirtyTag = true;
                }
            }


            // Any exception from building or storing the representation, including a null
            // dataContainer being dereferenced, is logged through TraceLog and then rethrown
            // unchanged to the caller.
            try
            {
                // The position is evaluated three times, once per representation mode. Each call
                // returns an already joined string, which can be empty when no field applies to
                // that mode.
                String disabledFields = GetDisabledHiddenReadOnlyFieldsMengenPosition(versandeinheitMengenPosition, 
																						 dataContainer,
                                                                                         RepresentationHelper.FieldRepresentations.Disabled
																						);

                String hiddenFields   = GetDisabledHiddenReadOnlyFieldsMengenPosition(versandeinheitMengenPosition, 
																						 dataContainer, 
                                                                                         RepresentationHelper.FieldRepresentations.Hidden
                                                                                         );

                String readOnlyFields = GetDisabledHiddenReadOnlyFieldsMengenPosition(versandeinheitMengenPosition, 
																						 dataContainer, 
                                                                                         RepresentationHelper.FieldRepresentations.READONLY
                                                                                         );

                var repInfoBuilder = new RepresentationInformationBuilder();

                // An empty list adds nothing to the builder, so a mode without fields leaves no
                // entry in the representation information.
                if (!String.IsNullOrEmpty(disabledFields)) repInfoBuilder.AddDisabledFields(disabledFields);
                if (!String.IsNullOrEmpty(hiddenFields))   repInfoBuilder.AddHiddenFields(hiddenFields);
                if (!String.IsNullOrEmpty(readOnlyFields))   repInfoBuilder.AddReadOnlyFields(readOnlyFields);

                // A null clearOldMessages is treated the same as false.
                if (clearOldMessages.HasValue && clearOldMessages.Value)
                {
                    tags.Add("ClearOldMessages");
                }

                bool? existingDirtyTag      = HelperFunctions.GetDataServiceContextTagValue2(dataContainer, "IsDirty");
                object existingDirtyTagPlus = HelperFunctions.GetDataServiceContextTagValue(dataContainer, "IsDirty");
                // SetDirtyTrue takes precedence: when both options resolve to true, only
                // "SetDirtyTrue" is sent and "SetDirtyFalse" is dropped.
                if (setDirtyTag.HasValue   && setDirtyTag.Value)    { tags.Add("SetDirtyTrue"); }
                else if (resetDirtyTag.HasValue && resetDirtyTag.Value) tags.Add("SetDirtyFalse");

                // When the list holds several tags, for example ClearOldMessages and SetDirtyTrue,
                // they are joined into one separated string and added in a single AddTags call.
                if (tags.Any())
                {
                    String value = HelperFunctions.CreateSeparetedString(tags);
                    if (!String.IsNullOrEmpty(value)) repInfoBuilder.AddTags(value);
                }

                // The builder output is stored on the position's container before the child rows
                // are processed. BuildOnlyIfRequired decides from the collected entries what is
                // stored.
                dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());

                // The parent's MitChargen flag, not a flag of each charge row, controls whether
                // charge fields are hidden. A null entity passes null rows and false, so no
                // container row finds a matching entity.
                SetRepresentationInformationMengenPositionChargen(versandeinheitMengenPosition?.Chargen, dataContainer.Chargen, versandeinheitMengenPosition?.MitChargen ?? false);
                // Same pattern for serial numbers: the parent's MitSeriennummern flag is passed to
                // every serial-number row, and it falls back to false when the entity is null.
                SetRepresentationInformationMengenPositionSeriennummern(versandeinheitMengenPosition?.Seriennummern, dataContainer.Seriennummern, versandeinheitMengenPosition?.MitSeriennummern ?? false);
            }
            catch(Exception ex)
            {
                // The exception is only recorded here. The bare throw keeps the original stack
                // trace for the caller.
                TraceLog.LogException(ex);
                throw;
            }
		}

        #region Methods

		#region --- Methods (SetRepresentationInformation) //

        /// <summary>
        /// Ermittelt, ob das Repräsentationsattribut gesetzt werden muss und
        /// reicht diese in den DataContainer weiter
        /// </summary>
        /// <param name="items"></param>
        /// <param name="dcSet"></param>
        /// <param name="mitChargen"></param>
		private static void SetRepresentationInformationMengenPositionChargen(IList<VersandeinheitMengenPositionCharge> items, DataContainerSet<VersandeinheitMengenPositionChargeDataContainer> dcSet, bool mitChargen)
        {
            // A null container set is skipped silently. A null entity list is handled inside the
            // loop through the null-conditional lookup.
            if (dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    // Pairs the container with its entity by comparing the entity Bag's "$uuid"
                    // string to the container's UuidValue. Rows without a Bag or without "$uuid"
                    // never match, and when several rows share a uuid the first one is used.
                    var item = items?.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    // Unmatched containers reach the per-row overload with a null item and get no
                    // representation information from this call.
                    SetRepresentationInformationMengenPositionChargen(item, dc, mitChargen);
                }
            }
        }

		/// <summary>
		/// Ermittelt, ob das Repräsentationsattribut gesetzt werden muss und
		/// reicht diese in den DataContainer weiter
		/// </summary>
		/// <param name="item"></param>
		/// <param name="dataContainer"></param>
		/// <param name="mitChargen"></param>
		private static void SetRepresentationInformationMengenPositionChargen(VersandeinheitMengenPositionCharge item, VersandeinheitMengenPositionChargeDataContainer dataContainer, bool mitChargen)
		{
            // No entity means no representation information is set on this container at all, not
            // even an empty one.
            if (item == null)
                return;

			// The parent's mitChargen value is passed through to each mode, but only the Hidden
			// branch of the Check method reads it.
			String disabledFields = GetDisabledHiddenReadOnlyFieldsMengenPositionCharge(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, mitChargen);
			String hiddenFields   = GetDisabledHiddenReadOnlyFieldsMengenPositionCharge(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, mitChargen);
			String readOnlyFields = GetDisabledHiddenReadOnlyFieldsMengenPositionCharge(item, dataContainer, RepresentationHelper.FieldRepresentations.READONLY, mitChargen);

			// Unlike the position, charge rows get only field lists, never tags such as
			// ClearOldMessages or the dirty flags.
			var repInfoBuilder = new RepresentationInformationBuilder();

			if (!String.IsNullOrEmpty(disabledFields)) repInfoBuilder.AddDisabledFields(disabledFields);
			if (!String.IsNullOrEmpty(hiddenFields))   repInfoBuilder.AddHiddenFields(hiddenFields);
			if (!String.IsNullOrEmpty(readOnlyFields))   repInfoBuilder.AddReadOnlyFields(readOnlyFields);

			// Each charge container receives its own representation information, independent of
			// the parent container's.
			dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
		}


        /// <summary>
        /// Ermittelt, ob das Repräsentationsattribut gesetzt werden muss und
        /// reicht diese in den DataContainer weiter
        /// </summary>
        /// <param name="items"></param>
        /// <param name="dcSet"></param>
        /// <param name="mitSeriennummern"></param>
        private static void SetRepresentationInformationMengenPositionSeriennummern(IList<VersandeinheitMengenPositionSeriennummer> items, DataContainerSet<VersandeinheitMengenPositionSeriennummerDataContainer> dcSet, bool mitSeriennummern)
        {
            // Serial-number counterpart of the charge loop above, with the same null handling for
            // the set and the entity list.
            if (dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    // Matching uses the same "$uuid" Bag entry against UuidValue, so serial-number
                    // rows without that Bag entry stay unpaired.
                    var item = items?.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    // Unpaired containers pass a null item, and the per-row overload returns at
                    // once for those.
                    SetRepresentationInformationMengenPositionSeriennummern(item, dc, mitSeriennummern);
                }
            }
        }

        /// <summary>
        /// Ermittelt, ob das Repräsentationsattribut gesetzt werden muss und
        /// reicht diese in den DataContainer weiter
        /// </summary>
        /// <param name="item"></param>
        /// <param name="dataContainer"></param>
        /// <param name="mitSeriennummern"></param>
        private static void SetRepresentationInformationMengenPositionSeriennummern(VersandeinheitMengenPositionSeriennummer item, VersandeinheitMengenPositionSeriennummerDataContainer dataContainer, bool mitSeriennummern)
        {
            // Only containers that were paired with an entity get representation information. The
            // others receive nothing from this call.
            if (item == null)
                return;

            // mitSeriennummern comes from the parent position and matters only in Hidden mode,
            // where it hides the Seriennummer field.
            String disabledFields = GetDisabledHiddenReadOnlyFieldsMengenPositionSeriennummer(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, mitSeriennummern);
            String hiddenFields = GetDisabledHiddenReadOnlyFieldsMengenPositionSeriennummer(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, mitSeriennummern);
            String readOnlyFields = GetDisabledHiddenReadOnlyFieldsMengenPositionSeriennummer(item, dataContainer, RepresentationHelper.FieldRepresentations.READONLY, mitSeriennummern);

            // Only disabled, hidden and read-only fields are set for serial-number rows. No tags
            // are added here.
            var repInfoBuilder = new RepresentationInformationBuilder();

            if (!String.IsNullOrEmpty(disabledFields)) repInfoBuilder.AddDisabledFields(disabledFields);
            if (!String.IsNullOrEmpty(hiddenFields)) repInfoBuilder.AddHiddenFields(hiddenFields);
            if (!String.IsNullOrEmpty(readOnlyFields)) repInfoBuilder.AddReadOnlyFields(readOnlyFields);

            // The stored result covers this single serial-number container only.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        #endregion

        #region --- Methods (implementation) //

        /// <summary>
        /// Ermittelt, welche der Felder disabled, hidden oder readonly gesetzt werden müssen 
        /// und liefert die entsprechende komma-separierte Liste zurück
        /// </summary>
        /// <param name="item">Die Entität der Versandeinheit-MengenPosition</param>
        /// <param name="dc">der Datencontainer der Versandeinheit-MengenPosition</param>
        /// <param name="representationMode">Hidden, Disabled oder Readonly</param>
        /// <returns></returns>
        private static String GetDisabledHiddenReadOnlyFieldsMengenPosition(VersandeinheitMengenPosition item, VersandeinheitMengenPositionDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<String> hiddenFields = new List<String>();

            // The empty child name marks the position itself rather than a child grid. It is
            // passed on to AddGridChildFields, which receives "Chargen" or "Seriennummern" from
            // the child variants.
            String dtoChildName = "";

            // The Check method already returns the complete list, including the grid child fields,
            // so the list here only forwards it.
            hiddenFields.AddRange(CheckFieldsRepesentationMengenPosition(item, dc, dtoChildName, representationMode));
 
            // CreateSeparetedString turns the names into the single string the builder expects. An
            // empty list leads to the empty-string check in the caller.
            return HelperFunctions.CreateSeparetedString(hiddenFields);
        }

        /// <summary>
        /// Ermittelt, welche der Felder disabled, hidden oder readonly gesetzt werden müssen 
        /// und liefert die entsprechende komma-separierte Liste zurück
        /// </summary>
        /// <param name="item">Die Entität der Versandeinheit-MengenPosition-Chargen</param>
        /// <param name="dc">der Datencontainer der Versandeinheit-MengenPosition-Chargen</param>
        /// <param name="representationMode">Hidden, Disabled oder Readonly</param>
        /// <returns></returns>
        private static String GetDisabledHiddenReadOnlyFieldsMengenPositionCharge(VersandeinheitMengenPositionCharge item, VersandeinheitMengenPositionChargeDataContainer dc, RepresentationHelper.FieldRepresentations representationMode, 
                                                                                  bool mitChargen)
        {
            List<String> hiddenFields = new List<String>();

            // Grid name under which charge fields are addressed. It is handed unchanged to
            // AddGridChildFields.
            String dtoChildName = "Chargen";

            // mitChargen is forwarded so that Hidden mode can hide all charge columns when the
            // parent position has no batches.
            hiddenFields.AddRange(CheckFieldsRepesentationMengenPositionCharge(item, dc, dtoChildName, representationMode, mitChargen));

            return HelperFunctions.CreateSeparetedString(hiddenFields);
        }

        /// <summary>
        /// Ermittelt, welche der Felder disabled, hidden oder readonly gesetzt werden müssen 
        /// und liefert die entsprechende komma-separierte Liste zurück
        /// </summary>
        /// <param name="item">Die Entität der Versandeinheit-MengenPosition-Seriennummern</param>
		/// <param name="dc">der Datencontainer der Versandeinheit-MengenPosition-SerienNr</param>
		/// <param name="representationMode">Hidden, Disabled oder Readonly</param>
        /// <returns></returns>
        private static String GetDisabledHiddenReadOnlyFieldsMengenPositionSeriennummer(VersandeinheitMengenPositionSeriennummer item, VersandeinheitMengenPositionSeriennummerDataContainer dc, RepresentationHelper.FieldRepresentations representationMode,
                                                                                        bool mitSeriennummern)
        {
            List<String> hiddenFields = new List<String>();

            // Grid name used for serial-number rows, passed through to AddGridChildFields.
            String dtoChildName = "Seriennummern";

            // The result is joined the same way as for the position and for charges.
            hiddenFields.AddRange(CheckFieldsRepesentationMengenPositionSerienNr(item, dc, dtoChildName, representationMode, mitSeriennummern));

            return HelperFunctions.CreateSeparetedString(hiddenFields);
        }


        /// <summary>
        /// Prüft, welche Felder für den speziellen Geschäftsvorfall 
        /// entweder disabled, hidden oder readonly gesetzt werden sollen 
        /// </summary>
        /// <param name="item">Die Versandeinheit-MengenPosition-Entität</param>
        /// <param name="dc">Der Versandeinheit-MengenPosition-Datencontainer</param>
        /// <param name="dtoChildName">Der Name des Child-Elements</param>
        /// <param name="representationMode">Hidden, Disabled oder ReadOnly</param>
        /// <returns>Eine Liste mit den Namen der zu ausblendenden Felder </returns>
        private static IList<String> CheckFieldsRepesentationMengenPosition(VersandeinheitMengenPosition item, VersandeinheitMengenPositionDataContainer dc, String dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            // Despite its name, the list collects the fields for whichever mode is requested:
            // disabled, hidden or read-only.
            List<String> hiddenFields = new List<String>();

            // None returns before AddGridChildFields is called, so that mode never gets grid child
            // fields either.
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return hiddenFields;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    // Disabled mode has no business rule for the position. Only the test switch
                    // adds field names here.
                    if (TestDisabledFields)
                    {
                        hiddenFields.Add("CollectionKey");
                        hiddenFields.Add("MengeHandelseinheiten");
                    }

                    break;
                case RepresentationHelper.FieldRepresentations.Hidden:
                    if (TestHiddenFields)
                    {
                        hiddenFields.Add("CollectionKey");
                        hiddenFields.Add("MengeHandelseinheiten");
                    }
                    // A null entity counts as "no batches", so the charge text and the Chargen
                    // grid are hidden when no entity is available.
                    if (item == null || !item.MitChargen)
                    {
                        hiddenFields.Add("ChargenText");
                        hiddenFields.Add("Chargen");
                    }
                    // A null entity also hides the serial-number text and the Seriennummern grid.
                    if (item == null || !item.MitSeriennummern)
                    {
                        hiddenFields.Add("SeriennummernText");
                        hiddenFields.Add("Seriennummern");
                    }
                    // Without a consumer-unit quantity type all six consumer-unit fields are
                    // hidden. Example: MitChargen false, MitSeriennummern true and
                    // MengeartVerbrauchereinheit null give eight names, ChargenText, Chargen and
                    // the six consumer-unit fields, before the grid fields are appended.
                    if (item == null || !item.MengeartVerbrauchereinheit.HasValue)
                    {
                        hiddenFields.Add("MengeVerbrauchereinheiten");
                        hiddenFields.Add("MengeneinheitVerbrauchereinheiten");
                        hiddenFields.Add("MengeVerbrauchereinheitNks");
                        hiddenFields.Add("MengeVerbrauchereinheitUmrechnung");
                        hiddenFields.Add("MengeVerbrauchereinheitenJeHandelseinheit");
                        hiddenFields.Add("MengeneinheitVerbrauchereinheitenJeHandelseinheit");
                    }

                    break;
                case RepresentationHelper.FieldRepresentations.READONLY:
                    if (TestReadonlyFields)
                    {
                        hiddenFields.Add("CollectionKey");
                        hiddenFields.Add("MengeHandelseinheiten");
                    }

                    // These read-only names are added for every position, whatever the entity's
                    // values are, and even when the item is null.
                    hiddenFields.Add("CollectionKey");
                    hiddenFields.Add("MengeBasis");
                    hiddenFields.Add("MengeBasisNks");
                    hiddenFields.Add("MitChargen");
                    hiddenFields.Add("ChargenText");
                    hiddenFields.Add("MitSeriennummern");
                    hiddenFields.Add("SeriennummernText");
                    hiddenFields.Add("MengeartHandelseinheit");
                    hiddenFields.Add("MengeneinheitHandelseinheiten");
                    hiddenFields.Add("MengeHandelseinheitUmrechnung");
                    hiddenFields.Add("MengeHandelseinheitNks");
                    hiddenFields.Add("MengeartVerbrauchereinheit");
                    hiddenFields.Add("MengeneinheitVerbrauchereinheiten");
                    hiddenFields.Add("MengeVerbrauchereinheitNks");
                    hiddenFields.Add("MengeVerbrauchereinheitUmrechnung");
                    hiddenFields.Add("MengeVerbrauchereinheitenJeHandelseinheit");
                    hiddenFields.Add("MengeneinheitVerbrauchereinheitenJeHandelseinheit");
                    break;
            }

            // The list built so far is passed to AddGridChildFields, and its result is appended
            // after the mode-specific names. The list is not de-duplicated here, so repeated names
            // reach the joined string.
            hiddenFields.AddRange(RepresentationHelper.AddGridChildFields(hiddenFields, dc, dtoChildName));

            return hiddenFields;
        }

        /// <summary>
        /// Prüft, welche Felder für den speziellen Geschäftsvorfall 
        /// entweder disabled, hidden oder readonly gesetzt werden sollen 
        /// </summary>
        /// <param name="item">Die Versandeinheit-MengenPosition-Entität-Versandeinheit-MengenPosition-Chargen</param>
        /// <param name="dc">Der Versandeinheit-MengenPosition-Datencontainer-Versandeinheit-MengenPosition-Chargen</param>
        /// <param name="dtoChildName">Der Name des Child-Elements</param>
        /// <param name="representationMode">Hidden, Disabled oder ReadOnly</param>
        /// <returns>Eine Liste mit den Namen der zu ausblendenden Felder </returns>
        private static IList<String> CheckFieldsRepesentationMengenPositionCharge(VersandeinheitMengenPositionCharge item, VersandeinheitMengenPositionChargeDataContainer dc, String dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool mitChargen)
        {
            List<String> hiddenFields = new List<String>();

            // As for the position, None returns an empty list and no grid child fields are added.
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return hiddenFields;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    if (TestDisabledFields)
                    {
                        hiddenFields.Add("Charge");
                    }

                    break;
                case RepresentationHelper.FieldRepresentations.Hidden:
                    if (TestHiddenFields)
                    {
                        hiddenFields.Add("Charge");
                    }
                    // When the parent position has no batches, every matched charge row hides its
                    // Charge, Menge and MengeNks columns. With TestHiddenFields also set, "Charge"
                    // appears twice.
                    if (!mitChargen)
                    {
                        hiddenFields.Add("Charge");
                        hiddenFields.Add("Menge");
                        hiddenFields.Add("MengeNks");
                    }

                    break;
                case RepresentationHelper.FieldRepresentations.READONLY:
                    if (TestReadonlyFields)
                    {
                        hiddenFields.Add("Charge");
                    }
                    // MengeNks is always read-only on charge rows, independent of mitChargen and
                    // of the test switch.
                    hiddenFields.Add("MengeNks");

                    break;
            }

            // The "Chargen" child name lets AddGridChildFields add fields for the charge grid to
            // this row's list.
            hiddenFields.AddRange(RepresentationHelper.AddGridChildFields(hiddenFields, dc, dtoChildName));

            return hiddenFields;
        }

        /// <summary>
        /// Prüft, welche Felder für den speziellen Geschäftsvorfall 
        /// entweder disabled, hidden oder readonly gesetzt werden sollen 
        /// </summary>
        /// <param name="item">Die Versandeinheit-MengenPosition-Entität-Versandeinheit-MengenPosition-Seriennummern</param>
        /// <param name="dc">Der Versandeinheit-MengenPosition-Datencontainer-Versandeinheit-MengenPosition-Seriennummern</param>
        /// <param name="dtoChildName">Der Name des Child-Elements</param>
        /// <param name="representationMode">Hidden, Disabled oder ReadOnly</param>
        /// <returns>Eine Liste mit den Namen der zu ausblendenden Felder </returns>
        private static IList<String> CheckFieldsRepesentationMengenPositionSerienNr(VersandeinheitMengenPositionSeriennummer item, VersandeinheitMengenPositionSeriennummerDataContainer dc, String dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool mitSeriennummern)
        {
            List<String> hiddenFields = new List<String>();

            // None ends the method early, without grid child fields.
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return hiddenFields;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    if (TestDisabledFields)
                    {
                        hiddenFields.Add("Seriennummer");
                    }

                    break;
                case RepresentationHelper.FieldRepresentations.Hidden:
                    if (TestHiddenFields)
                    {
                        hiddenFields.Add("Seriennummer");
                    }
                    // Without serial numbers on the parent position, the only column of a matched
                    // serial-number row, Seriennummer, is hidden.
                    if (!mitSeriennummern)
                    {
                        hiddenFields.Add("Seriennummer");
                    }

                    break;
                case RepresentationHelper.FieldRepresentations.READONLY:
                    // Serial-number rows have no regular read-only field. Only the test switch
                    // adds one.
                    if (TestReadonlyFields)
                    {
                        hiddenFields.Add("Seriennummer");
                    }

                    break;
            }

            // The "Seriennummern" child name is passed so that AddGridChildFields can add fields
            // for the serial-number grid.
            hiddenFields.AddRange(RepresentationHelper.AddGridChildFields(hiddenFields, dc, dtoChildName));

            return hiddenFields;
        }
        #endregion


        #endregion
	}
}
