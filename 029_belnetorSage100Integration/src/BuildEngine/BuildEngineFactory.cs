using System;
using System.Reflection;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Integration.BuildEngine
{
    /// <summary>
    /// A build engine of a process: it prepares its documents and then executes (saves) them.
    /// </summary>
    public interface IProcessBuildEngine
    {
        void Prepare();

        void Execute();
    }

    public static class BuildEngineFactory
    {
        private static bool? _hasRvb;

        /// <summary>
        /// True when the traceability module (RENROZO, formerly RVB) is installed, i.e. its assembly
        /// belnetor.RENROZO can be loaded.
        /// </summary>
        public static bool HasRVB()
        {
            if (_hasRvb.HasValue) return _hasRvb.Value;
            try
            {
                Assembly.Load("belnetor.RENROZO");
                _hasRvb = true;
            }
            catch (Exception ex)
            {
                TraceLog.LogVerbose("RENROZO not installed: " + ex.Message);
                _hasRvb = false;
            }
            return _hasRvb.Value;
        }
    }
}
