using System;
using System.Collections.Generic;

using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration;

/// <summary>
/// Opens an ERP company (Mandant) for a data connection.
/// </summary>
public interface IMandantProvider
{
    IDisposable GetMandant(DataConnection connection);

    IDisposable GetMandant(DataConnection connection, LicenseModeEnum licModus);

    IEnumerable<short> MandantsDefined(DataConnection connection);
}

/// <summary>
/// The licence a session is opened under (the ERP application token).
/// </summary>
public enum LicenseModeEnum
{
    ThirdParty = 0,
    Wawi = 1,
    Pelriro = 2
}
