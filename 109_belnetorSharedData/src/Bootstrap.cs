using Dapper;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Registers the ERP bool mapping (-1/0) with Dapper once per process.
    /// </summary>
    public static class Bootstrap
    {
        private static bool _dapperBootstrapped;

        public static void BoostrapDapper()
        {
            if (_dapperBootstrapped)
                return;

            SqlMapper.RemoveTypeMap(typeof(bool));
            SqlMapper.AddTypeHandlerImpl(typeof(bool), new ELBELORBoolTypeHandler(), true);

            _dapperBootstrapped = true;
        }
    }
}
