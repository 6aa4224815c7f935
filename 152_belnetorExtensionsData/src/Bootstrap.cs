/*
 * Replaces Dapper's built-in bool mapping with ELBELORBoolTypeHandler; the static flag turns every
 * later call into a no-op.
 */
using Dapper;

namespace belnetor.Extensions.Data
{
    public static class Bootstrap
    {
        private static bool _dapperBootstrapped = false;

        public static void BoostrapDapper()
        {
            if (_dapperBootstrapped)
                return;

            // remove type map for bool
            SqlMapper.RemoveTypeMap(typeof(bool));

            // handlers
            SqlMapper.AddTypeHandlerImpl(typeof(bool), new ELBELORBoolTypeHandler(), true);

            _dapperBootstrapped = true;
        }
    }
}
