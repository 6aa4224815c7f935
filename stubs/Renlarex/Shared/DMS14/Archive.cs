// Stand-in for the Renlarex host: an opened DMS archive with its document registrations (Renlarex.Shared.DMS14.Archive).
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.Shared.DMS14
{
    public class Archive
    {
        internal Archive(Mandant man, ArchiveConfiguration configuration, string user)
        {
            Mandant = man;
            Configuration = configuration;
            User = user;
            DocumentRegistrations = new DocumentRegistrationCollection();
        }

        internal Mandant Mandant { get; }
        internal string User { get; }
        public ArchiveConfiguration Configuration { get; }
        public DocumentRegistrationCollection DocumentRegistrations { get; }

        /// <summary>Registers a document to be added under <paramref name="registrationId"/>; the
        /// registration is held by the archive until the document is added.</summary>
        public ResultInformation RegisterDocument(string registrationId, string documentType, string documentTitle, string documentDescription,
            string parameters, string key, DocumentRegistration.CallingAction action)
        {
            if (string.IsNullOrWhiteSpace(registrationId))
                return ResultInformation.Failure(ResultInformation.Code.FAIL, "No registration id.");
            if (DocumentRegistrations[registrationId] != null)
                return ResultInformation.Failure(ResultInformation.Code.FAIL, "Registration " + registrationId + " exists.");
            DocumentRegistrations.Add(new DocumentRegistration(this, registrationId, documentType, documentTitle, documentDescription, parameters, key));
            return ResultInformation.Success();
        }
    }

    public class DocumentRegistrationCollection : List<DocumentRegistration>
    {
        public DocumentRegistration this[string registrationId] => this.FirstOrDefault(r => string.Equals(r.RegistrationId, registrationId, StringComparison.Ordinal));
    }
}
