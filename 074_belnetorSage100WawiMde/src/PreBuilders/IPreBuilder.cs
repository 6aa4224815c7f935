using System.Collections.Generic;

using belnetor.Sage100.Wawi.Mde.Builders;


namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    /// <summary>
    /// Pre-build step run first, before preparation and execution; its results are available to the
    /// rest of the builder chain.
    /// </summary>
    public interface IPreBuilder
    {
        /// <summary>
        /// Führt die Vorbereitung vor der Vorbereitung und Ausführung des Beleges aus, diese wird als erste Handlung
        /// durchgeführt und die Informationen stehen denen in der Builder-Kette zur verfügung
        /// </summary>
        /// <param name="mdeBuilder"></param>
        void Process(MdeBuildBase mdeBuilder);
    }
}
namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    /// <summary>
    /// Optional callbacks for a pre-build step at three stages: after preparation, during
    /// execution, and after saving, printing and backup.
    /// </summary>
    public interface IPreBuilderExecutable
    {
        /// <summary>
        /// Ein Prebuilder ist vorbereitet, alle anderen Schritte sind durchgeführt (soweit im Enginem, könnte Backoffice/FaBelegManager/eigene Builder abgreifen
        /// </summary>
        void Prepared();

        /// <summary>
        /// Der Prebuilder wird gerade ausgeführt, aktuell wird nur im Engine gespeichert
        /// </summary>
        void Executing();

        /// <summary>
        /// Der Prebuilder wurde durchgeführt nach dem Speichern, Drucken und Backup des Beleges
        /// </summary>
        void Executed();
    }
    
    /// <summary>
    /// Implemented by a pre-build step to report warnings collected after execution.
    /// </summary>
    public interface IPreBuilderWithWarnings
    {
        List<string> AfterExecuteWarnings { get; }
    }
}
