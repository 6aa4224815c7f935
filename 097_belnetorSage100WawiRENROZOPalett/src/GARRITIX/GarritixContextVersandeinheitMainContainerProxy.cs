/*
 * Carries one Versandeinheit business object, its data container and an error collection to
 * GARRITIX extension code, along with an optional cancel flag. The constructor rejects a null
 * business object or container but accepts null errors. All three references are fixed after
 * construction.
 */
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.GARRITIX
{
    /// <summary>
    /// Context handed to GARRITIX extensions that carries the business object and its data container for
    /// one operation.
    /// </summary>
    public class GarritixContextVersandeinheitMainContainerProxy : GarritixContextEngine2
    {
        private readonly VersandeinheitMainContainer _versandeinheitMainContainer;
        private readonly DataContainer _dataContainer;
        private readonly ApplicationStateInfo _errors;
        private readonly bool _supportsCancel;
        private bool _cancel;

        public GarritixContextVersandeinheitMainContainerProxy(VersandeinheitMainContainer versandeinheitMainContainer, DataContainer dataContainer, ApplicationStateInfo errors, bool supportsCancel)
        {
            _versandeinheitMainContainer = versandeinheitMainContainer ?? throw new ArgumentNullException(nameof(versandeinheitMainContainer));
            _dataContainer = dataContainer ?? throw new ArgumentNullException(nameof(dataContainer));

            _errors = errors;
            _supportsCancel = supportsCancel;
        }

        public VersandeinheitMainContainer VersandeinheitMainContainer => _versandeinheitMainContainer;
        public DataContainer DataContainer => _dataContainer;
        public ApplicationStateInfo Errors => _errors;

        /// <summary>
        /// Reading Cancel always works and returns false until it is set. Setting it throws
        /// NotSupportedException when the context was created with supportsCancel false, so callers
        /// should check SupportsCancel first.
        /// </summary>
        public bool Cancel
        {
            get => _cancel;
            set
            {
                if (!_supportsCancel)
                    throw new NotSupportedException(@"Eigenschaft 'Cancel' nicht unterstützt!");

                _cancel = value;
            }
        }
        public bool SupportsCancel => _supportsCancel;
    }
}
