/*
 * Bundles a VersandeinheitMainContainer with an error collector and a cancel flag, for passing as
 * a GarritixContextEngine. The creator decides through supportsCancel whether receivers may set
 * Cancel; otherwise setting it throws.
 */
using System;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX
{
    /// <summary>
    /// Kontext für die GARRITIX
    /// </summary>
    public class GarritixContextVersandeinheitMainContainer : GarritixContextEngine
    {
        #region Private Fields

        private readonly VersandeinheitMainContainer _versandeinheitMainContainer;
        private readonly bool _supportsCancel;
        private bool _cancel;
        private readonly ApplicationStateInfo _errors;

        #endregion

        #region Constructors
        public GarritixContextVersandeinheitMainContainer(VersandeinheitMainContainer versandeinheitMainContainer, ApplicationStateInfo errors, bool supportsCancel)
        {
            // A null container is rejected at construction, so VersandeinheitMainContainer is
            // never null afterwards.
            _versandeinheitMainContainer = versandeinheitMainContainer ?? throw new ArgumentNullException("versandeinheitMainContainer");
            _supportsCancel = supportsCancel;
            // Unlike the container, errors is not checked and may be null.
            _errors = errors;
        }
        #endregion

        #region Public Properties
        public VersandeinheitMainContainer VersandeinheitMainContainer { get { return _versandeinheitMainContainer; } }
        public bool Cancel
        {
            get { return _cancel; }
            set
            {
                // Setting Cancel when cancelling is not supported throws NotSupportedException,
                // even for false. Reading Cancel always works and gives false until it is set.
                if (!_supportsCancel)
                    throw new NotSupportedException("Eigenschaft 'Cancel' nicht unterstützt!");
                _cancel = value;
            }
        }
        public ApplicationStateInfo Errors { get { return _errors; } }
        public bool SupportsCancel { get { return _supportsCancel; } }

        #endregion
    }
}
