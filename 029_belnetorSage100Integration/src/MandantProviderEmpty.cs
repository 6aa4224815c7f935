/*
 * Stands in when no Office Line connection is defined or the real provider cannot be built.
 */
using System;
using System.Collections.Generic;

using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration;

public class MandantProviderEmpty : IMandantProvider
{
    /// <summary>
    /// Returning null lets MandantCache.Get treat this connection as having no mandant.
    /// </summary>
    public IDisposable GetMandant(DataConnection connection) => null;

    public IDisposable GetMandant(DataConnection connection, LicenseModeEnum licModus) => throw new NotImplementedException();

    /// <summary>
    /// Matches the list MandantProvider returns when its query fails.
    /// </summary>
    public IEnumerable<short> MandantsDefined(DataConnection connection) => new List<short> { 0 };
}
