using System;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.GARRITIX
{
    /// <summary>
    /// Extension context that hands a ChargeMainContainer to handlers, together with an error
    /// collector and an optional cancel flag that handlers may set.
    /// </summary>
    public class GarritixContextChargeMainContainer : GarritixContextEngine
    {
        /// <summary>
        /// Required and fixed at construction; the constructor rejects null, so ChargeMainContainer
        /// never returns null.
        /// </summary>
        private readonly ChargeMainContainer _chargeMainContainer;
        /// <summary>
        /// Fixed at construction. It decides for the whole life of the context whether the Cancel
        /// setter is allowed.
        /// </summary>
        private readonly bool _supportsCancel;
        private bool _cancel;

        /// <summary>
        /// Not checked for null, unlike the container, so Errors may return null when the caller
        /// passes none.
        /// </summary>
        private readonly ApplicationStateInfo _errors;

        /// <summary>
        /// Initializes a new instance of the <see cref="GarritixContextChargeMainContainer" /> class.
        /// </summary>
        /// <param name="chargeMainContainer">The chargeMianContainer.</param>
        /// <param name="errors">The errors.</param>
        /// <param name="supportsCancel">if set to <c>true</c> [supports cancel].</param>
        /// <exception cref="System.ArgumentNullException">chargeMainContainer</exception>
        public GarritixContextChargeMainContainer(ChargeMainContainer chargeMainContainer, ApplicationStateInfo errors, bool supportsCancel)
        {
            // Only the container is validated here; errors may be null and supportsCancel has no
            // restriction.
            if (chargeMainContainer == null)
                throw new ArgumentNullException("chargeMainContainer");

            _chargeMainContainer = chargeMainContainer;
            _supportsCancel = supportsCancel;
            _errors = errors;
        }

        /// <summary>
        /// Gets the chargeMianContainer.
        /// </summary>
        /// <value>The  Chargenkarte.</value>
        public ChargeMainContainer ChargeMainContainer
        {
            get { return _chargeMainContainer; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="GarritixContextChargeMainContainer" /> is cancel.
        /// </summary>
        /// <value><c>true</c> if cancel; otherwise, <c>false</c>.</value>
        /// <exception cref="System.NotSupportedException">Eigenschaft 'Cancel' nicht unterstützt!</exception>
        public bool Cancel
        {
            get { return _cancel; }
            // Reading Cancel always works and returns false until it is set. Writing it is allowed
            // only when the context was created with supportsCancel true.
            set
            {
                // The throw comes before the assignment, so a rejected write leaves _cancel
                // unchanged.
                if (!_supportsCancel) throw new NotSupportedException("Eigenschaft 'Cancel' nicht unterstützt!");

                _cancel = value;
            }
        }

        /// <summary>
        /// Gets the errors.
        /// </summary>
        /// <value>The errors.</value>
        public ApplicationStateInfo Errors
        {
            get { return _errors; }
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="GarritixContextChargeMainContainer"/> is cancel.
        /// </summary>
        /// <value><c>true</c> if cancel; otherwise, <c>false</c>.</value>
        public bool SupportsCancel
        {
            get { return _supportsCancel; }
        }
    }
}
