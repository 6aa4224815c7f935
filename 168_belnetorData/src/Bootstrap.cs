/*
 * Registers a Dapper handler that writes bool parameters as Int16 -1 or 0.
 */
using belnetor.Data;
using Dapper;

namespace belnetor.Data;
public static class Bootstrap
{
    private static bool _dapperBootstrapped = false;

	public static void BoostrapDapper()
	{
		if (_dapperBootstrapped)
		{
			return;
        }
		// map bool
		SqlMapper.RemoveTypeMap(typeof(bool));
		SqlMapper.AddTypeHandlerImpl(typeof(bool), new ELBELORBoolTypeHandler(), true);
		_dapperBootstrapped = true;
    }
}
