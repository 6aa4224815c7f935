/*
 * Assembles the ordered list of pre-build steps for a document type. Base cleanup steps are always
 * added, and further steps are switched on by the type's flags for charges, serial numbers,
 * pallets, compounds, picking, production feedback, follow-up documents and reservations. List
 * order is run order, and later steps read state that earlier ones set up. An intercompany sync
 * step is appended last, and only when its assembly file lies beside the executing assembly; that
 * step is created by reflection from a type-name string.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Shared.Tools;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public static class PrebilderPipelineFactoryPaletten
    {
        /// <summary>
        /// True when the intercompany pallet assembly sits in the same directory as this assembly's
        /// file.
        /// </summary>
        private static bool HasInterCompany()
        {
            var executionDir = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            executionDir = System.IO.Path.Combine(executionDir, "belnetor.Sage100.InterCompany.Paletten.dll");
            return System.IO.File.Exists(executionDir);
        }

        /// <summary>
        /// The pre-builders of the pallet builders: the steps of the standard pipeline (074) with this folder's batch,
        /// serial and production-order steps in their place, and the pallet steps the document type switches on.
        /// </summary>
        public static List<IPreBuilder> GetPipeline(MdeBelegart mdeBelegart)
        {
            var pipeline = new List<IPreBuilder>();

            if (mdeBelegart.IstVKBeleg)
                pipeline.Add(new UeberlieferungVKValidator());

            pipeline.Add(new NegatePositionen());
            pipeline.Add(new RemoveEmptyPositionen());
            pipeline.Add(new RemoveEmptyChargenSerienNr());
            pipeline.Add(new LagerplatzAusStuecklistenInitializer());

            // the pallet manager first: every pallet step reads it
            pipeline.Add(new PalettenManagerInitializer());

            if (mdeBelegart.PalInPalWirkung == PalInPalWirkung.PachfachKommissionierung)
                pipeline.Add(new PackfachVerteiler());

            if (mdeBelegart.OnlineProduktionModus != MdeOnlineProduktionModus.None)
                pipeline.Add(new OnlineProduktionIF());

            // Charges are created unless the type reduces stock without production (e.g.
            // Bestandswirkung -1 with KeineProduktion); the command text "CreateChargeMode" forces
            // creation even then.
            if (!(mdeBelegart.Bestandswirkung < 0 && mdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.KeineProduktion)
                || mdeBelegart.Command.Contains("CreateChargeMode"))
                pipeline.Add(new ChargeCreator());

            // Same rule for serial numbers, with "CreateSeriennummerMode" forcing creation.
            if (!(mdeBelegart.Bestandswirkung < 0 && mdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.KeineProduktion)
                || mdeBelegart.Command.Contains("CreateSeriennummerMode"))
                pipeline.Add(new SeriennummerCreator());

            if (mdeBelegart.MitChargenAnalysen == true)
                pipeline.Add(new ChargenAnalysen());

            // Pallets get initialized and given storage locations before the optional split and
            // before PalettenCreator runs.
            pipeline.Add(new PalettenInitializer());
            pipeline.Add(new PalettenLagerplatzInitializer());

            if (mdeBelegart.MitPalettenSplit == true)
                pipeline.Add(new PalettenSplitter());

            pipeline.Add(new PalettenCreator());

            if (mdeBelegart.IstSeriennummernInPalettenEinfuegen)
                pipeline.Add(new SeriennummernInPalettenEinfuegen());

            if (mdeBelegart.OnlineProduktionModus != MdeOnlineProduktionModus.None)
                pipeline.Add(new OnlineProduktionPps());

            // positive pallet-in-pallet effects build compounds, negative ones separate them
            if (mdeBelegart.PalInPalWirkung > PalInPalWirkung.KeineWirkung)
                pipeline.Add(new VerbundCreator());
            else if (mdeBelegart.PalInPalWirkung < PalInPalWirkung.KeineWirkung)
                pipeline.Add(new VerbundTrenner());

            // Online picking runs when a picking mode is set (a missing mode counts as 0), or for
            // pack-compartment picking, which also added PackfachVerteiler earlier.
            if (mdeBelegart.OnlineKommissionierungModus.GetValueOrDefault() != 0 || mdeBelegart.PalInPalWirkung == PalInPalWirkung.PachfachKommissionierung)
                pipeline.Add(new OnlineKommissionierung());

            if (mdeBelegart.IstPpsRueckmeldung)
            {
                // ZielFaPositionInitializer fills the order references directly before
                // PpsKorrektur builds feedback from the same references.
                pipeline.Add(new ZielFaPositionInitializer());
                pipeline.Add(new PpsKorrektur());
            }

            if (mdeBelegart.IstVKBeleg || mdeBelegart.IstEKBeleg)
                pipeline.Add(new AbfBuilderInitializer());

            // The online follow-up initializer is added only alongside AbfBuilderInitializer, that
            // is, for sales or purchase types.
            if ((mdeBelegart.IstVKBeleg || mdeBelegart.IstEKBeleg) && mdeBelegart.OnlineAbfBelegModus != 0)
                pipeline.Add(new OnlineAbfBelegInitializer());

            if (mdeBelegart.Reservierung.HasValue)
                pipeline.Add(new PalettenReservierungHandler());

            if (HasInterCompany())
                pipeline.Add(CreateICPalettenSyncPrebuilder());

            return pipeline;
        }

        /// <summary>
        /// Resolves the intercompany step from its type-name string; a null result or a type that
        /// isn't an IPreBuilder throws ArgumentException.
        /// </summary>
        private static IPreBuilder CreateICPalettenSyncPrebuilder()
        {
            const string typeName = "belnetor.Sage100.InterCompany.Paletten, belnetor.Sage100.InterCompany.Paletten.PalettenSyncPrebuilder";
            var instance = ReflectionHelper.Create(typeName) ?? throw new ArgumentException("Failed to initialize '" + typeName + "'");
            if (instance is not IPreBuilder resultInstance)
                throw new ArgumentException("'" + typeName + "' does not implement interface IMdeBuildEngine");
            return resultInstance;
        }
    }
}
