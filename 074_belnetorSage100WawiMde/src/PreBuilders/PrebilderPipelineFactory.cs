/*
 * Builds the ordered list of pre-build steps for an MDE document type. GetPipeline adds
 * UeberlieferungVKValidator for sales documents and four fixed steps first. It then adds the batch
 * and serial number creators, the PPS and order-related initializers according to the document
 * type's flags. Last comes an optional step created by reflection when a separate assembly file is
 * found beside the executing one.
 */
using System;
using System.Collections.Generic;

using Renlarex.OfficeLine.Wawi.LagerEngine;

using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Mde;
using belnetor.Shared.Tools;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public static class PrebilderPipelineFactory
    {
        public static bool HasWaage()
        {
            // Only checks that the file exists next to the executing assembly; nothing is loaded
            // here.
            string assemblyPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            assemblyPath = System.IO.Path.Combine(assemblyPath, "belnetor.Sage100.Wawi.Waage.Mde.dll");
            return System.IO.File.Exists(assemblyPath);
        }

        public static IPreBuilder CreateWaageProtokollReferencePrebuilder()
        {
            string typeName = "belnetor.Sage100.Wawi.Waage.Mde, belnetor.Sage100.Wawi.Waage.Mde.WaageProtokollReferencePrebuilder";
            // Both a null result and an object that does not implement IPreBuilder end in an
            // ArgumentException.
            object o = ReflectionHelper.Create(typeName) ?? throw new ArgumentException("Failed to initialize '" + typeName + "'");
            IPreBuilder builder = o as IPreBuilder;

            if (builder == null)
                throw new ArgumentException("'" + typeName + "' does not implement interface IMdeBuildEngine");

            return builder;
        }

        public static List<IPreBuilder> GetPipeline(MdeBelegart mdeBelegart)
        {
            var pipeline = new List<IPreBuilder>();

            if (mdeBelegart.IstVKBeleg)
                pipeline.Add(new UeberlieferungVKValidator());

            pipeline.Add(new NegatePositionen());

            pipeline.Add(new RemoveEmptyPositionen());
            pipeline.Add(new RemoveEmptyChargenSerienNr());
            pipeline.Add(new LagerplatzAusStuecklistenInitializer());

            // Batch creation is skipped only for stock-reducing types without online production,
            // unless the command names CreateChargeMode. For example, Bestandswirkung -1 with
            // KeineProduktion and no parameter skips it. Bestandswirkung 1 adds it, though Process
            // then returns at once without the parameter.
            if (!(mdeBelegart.Bestandswirkung < 0
                && mdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.KeineProduktion)
                || mdeBelegart.Command.Contains("CreateChargeMode"))
                pipeline.Add(new ChargeCreator());

            // Same rule as above for serial numbers, keyed on CreateSeriennummerMode.
            if (!(mdeBelegart.Bestandswirkung < 0
                && mdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.KeineProduktion)
                || mdeBelegart.Command.Contains("CreateSeriennummerMode"))
                pipeline.Add(new SeriennummerCreator());

            if (mdeBelegart.IstPpsRueckmeldung)
                pipeline.Add(new ZielFaPositionInitializer());

            if (mdeBelegart.IstVKBeleg || mdeBelegart.IstEKBeleg)
                pipeline.Add(new AbfBuilderInitializer());

            // Added for any non-zero online mode, after AbfBuilderInitializer.
            if ((mdeBelegart.IstVKBeleg || mdeBelegart.IstEKBeleg)
                && mdeBelegart.OnlineAbfBelegModus != 0)
                pipeline.Add(new OnlineAbfBelegInitializer());

            // The reflected step is always last when present.
            if (HasWaage())
                pipeline.Add(CreateWaageProtokollReferencePrebuilder());

            return pipeline;
        }
    }
}
