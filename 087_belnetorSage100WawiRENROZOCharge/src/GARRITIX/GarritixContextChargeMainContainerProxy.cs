/*
 * Wraps a charge entity and its data container for a GarritixContextEngine2 context. It also
 * carries an error collection and a cancel flag that can be set only when cancellation was enabled
 * at construction. All fields are fixed by the constructor except the cancel flag.
 */
using System;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.GARRITIX;

/// <summary>
/// Für die statische Datenprüfung und Datenbereinigung.
/// hier wird auf die Entities eingeschränkt wegen der AssignedState
/// </summary>
public class GarritixContextChargeMainContainerProxy : GarritixContextEngine2
{
    #region #### PRIVATE VARIABLES ####

    private readonly ChargeMainContainer _chargeMainContainer;
    private readonly DataContainer _dataContainer;
    private readonly ApplicationStateInfo _errors;
    /// <summary>
    /// This flag is fixed at construction and decides whether Cancel may be set at all.
    /// </summary>
    private readonly bool _supportsCancel;
    private bool _cancel;

    #endregion #### PRIVATE VARIABLES ####

    #region ### PUBLIC CONSTRUCTORS ####

    public GarritixContextChargeMainContainerProxy(
        ChargeMainContainer chargeMainContainer,
        DataContainer dataContainer,
        ApplicationStateInfo errors,
        bool supportsCancel)
    {
        // The entity and the data container are required; errors is stored as given and may be
        // null.
        _chargeMainContainer = chargeMainContainer ?? throw new ArgumentNullException("chargeMainContainer");
        _dataContainer = dataContainer ?? throw new ArgumentNullException("dataContainer");
        _errors = errors;
        _supportsCancel = supportsCancel;
    }

    #endregion ### PUBLIC CONSTRUCTORS ####

    #region ### PROPERTIES ####

    public ChargeMainContainer ChargeMainContainer { get => _chargeMainContainer; }

    public DataContainer DataContainer { get => _dataContainer; }

    public ApplicationStateInfo Errors { get => _errors; }

    /// <summary>
    /// The getter always works and returns false until the flag is set.
    /// </summary>
    public bool Cancel
    {
        get => _cancel;
        set
        {
            // Setting the flag, even to false, throws when cancellation was not enabled at
            // construction.
            if (!_supportsCancel)
                throw new NotSupportedException(string.Format("Eigenschaft 'Cancel' nicht unterstützt!"));

            _cancel = value; }
    }

    public bool SupportsCancel { get => _supportsCancel; }

    #endregion ### PROPERTIES ####
}
