/*
 * Gives header data-service extensions an editability flag and wraps permission checks. Each
 * BelegValidation method creates its own Berechtigungen checker and runs one check for the given
 * mandant, permission name and option name. On failure it copies that checker's errors into the
 * caller's collection, so only this check's errors are added.
 */
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using Renlarex.Core.Data;
using Renlarex.Core.Data.Attributes;
using Renlarex.Core.Data.RuleManagement;
using Renlarex.OfficeLine.Wawi.Tools.CompInteractionModel;
using Renlarex.OfficeLine.Wawi.Tools.CompInteractionModel.Containers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Rule.MethodExecutor;
using Renlarex.OfficeLine.Shared.RealTimeData.Rule.MethodExecutor;
using Renlarex.Shared.Data;
using Renlarex.Shared.Data.BuilderRule;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.OfficeLine.Data.Repository.Common;
using Dapper;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine.Devices.Dtos;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.OfficeLine.Data.Basics.Dtos;

namespace belnetor.Sage100.RealTimeData.DataServices
{
    /// <summary>
    /// Basis für alle Kopf-Klassen
    /// </summary>
    public abstract class DataServiceExtensionsKopfBase : DataServiceExtensionsBase
    {
        public bool IstBearbeitbar { get; set; }
    }

    public static class BelegValidation
    {
        /// <summary>
        /// Returns true when the load permission check passes. Otherwise it appends the checker's
        /// errors to errors, which must not be null, and returns false.
        /// </summary>
        public static bool BeforeLoad(Mandant mandant, ApplicationStateInfo errors, string permissionName, string optionName)
        {
            var berechtigungen = new belnetor.Sage100.RealTimeData.Helper.Berechtigungen();
            if (berechtigungen.CheckPermissionLoad(mandant, permissionName, optionName)) return true;
            errors.AddRange(berechtigungen.Errors);
            return false;
        }

        /// <summary>
        /// Returns true only when CheckPermissionUpdate passes. Otherwise it appends the checker's
        /// errors and returns false, the same way BeforeLoad does.
        /// </summary>
        public static bool IsReadOnly(Mandant mandant, ApplicationStateInfo errors, string permissionName, string optionName)
        {
            var berechtigungen = new Berechtigungen();
            if (berechtigungen.CheckPermissionUpdate(mandant, permissionName, optionName)) return true;
            errors.AddRange(berechtigungen.Errors);
            return false;
        }        
    }
}
