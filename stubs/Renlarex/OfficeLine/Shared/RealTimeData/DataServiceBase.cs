// Stand-in for the Renlarex host: base of an AppDesigner data service (Renlarex.OfficeLine.Shared.RealTimeData). The
// host prepares it with the metadata and the company, then calls the data actions; an action the service does not
// override answers with an error status. The host runner (stubs/RenlarexHost) lists the derived services.
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.OfficeLine.Shared.RealTimeData
{
    public abstract class DataServiceBase
    {
        protected Mandant Mandant { get; private set; }
        protected RealTimeDataContext Context { get; private set; }
        protected DataStructure MetadataAsDataStructure { get; set; }
        protected DataEditPart MetadataDataEditPart { get; set; }

        /// <summary>The host's start of a data service: the company it works on.</summary>
        public void Initialize(Mandant mandant)
        {
            Mandant = mandant;
            Context = new RealTimeDataContext(mandant);
        }

        public virtual void PrepareMetadata(DataObjectBase rawMetadata) { }

        /// <summary>The parts of a composite record key as the host joins them ("|" between the parts).</summary>
        protected static string[] DecodeKeys(string key) => (key ?? string.Empty).Split('|');

        public virtual DataActionResult<DataContainer> GetItem(DataActionRequest request) => NotSupported<DataContainer>();
        public virtual DataActionResult<DataContainerSet> GetList(DataActionRequest request) => NotSupported<DataContainerSet>();
        public virtual DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var template = new DataContainer { State = DataContainerState.New };
            GetDefaultTemplate(template);
            return new DataActionResult<DataContainer> { Data = template };
        }
        public virtual DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request) => NotSupported<DataContainer>();
        public virtual DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request) => NotSupported<DataContainer>();
        public virtual DataActionResult Delete(DataActionRequest request) => NotSupported<object>();
        public virtual DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            var r = new DataServiceExecuteResponse { Status = DataActionResultStatus.Error };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = GetType().Name + " has no method " + request?.MethodName });
            return r;
        }

        /// <summary>Fills a new container with an empty value for each field of the data structure.</summary>
        protected void GetDefaultTemplate(DataContainer container)
        {
            if (MetadataAsDataStructure == null) return;
            foreach (var f in MetadataAsDataStructure.Fields)
                if (!container.ContainsField(f.Name)) container.Fill(f.Name, null);
        }

        /// <summary>Adds the message an Execute hands back (069, 087) to the answer's messages: an error when
        /// <paramref name="asError"/>, else a note; the status becomes Error / OkWarning. Nothing when the text is empty.</summary>
        protected void BuildResultMessages(DataContainer data, bool asError, bool asInfo, string text,
            ref DataActionResultStatus status, ref DataActionResultMessages messages)
        {
            if (string.IsNullOrEmpty(text) || !(asError || asInfo)) return;
            messages.Add(new DataActionResultMessage { Severity = asError ? DataActionResultMessageSeverity.Error : DataActionResultMessageSeverity.Info, Message = text });
            status = asError ? DataActionResultStatus.Error : DataActionResultStatus.OkWarning;
        }

        private DataActionResult<T> NotSupported<T>()
        {
            var r = new DataActionResult<T> { Status = DataActionResultStatus.Error };
            r.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = GetType().Name + ": action not supported." });
            return r;
        }
    }
}
