/*
 * Holds fixed values for the mutation logging module: security registration data for the
 * application, message numbers, the trigger name, the client column name and a list of excluded
 * column type codes.
 */
namespace belnetor.Sage100.Wawi.Mutation
{
    public class Constants
    {
        public struct Security
        {
            public const short APP_MUTATION = 96;
            public const string APP_NAME_MUTATION = "Mutationsprotokollierung";
            public const short APP_REVISION = 2;
            public const bool SUPPORTS_CLIENT = false;
            public const bool SUPPORTS_LIGHT = false;
        }

        public const short NLS_ErrTriggerDelete = 2003;
        public const short NLS_ErrNoPrimaryKey = 2005;

        public const short NLS_Record_Insert = 1001;
        public const short NLS_Record_Delete = 1002;
        public const short NLS_Record_Update = 1003;

        public const string TRIGGERNAME = "TRIUD_abaMut";
        /// <summary>
        /// MitMandantInTabelle looks up this column name; if the table has it, generated triggers
        /// record rows per client instead of client 0.
        /// </summary>
        public const string COLUMN_NAME_MANDANT = "Mandant";

        public const string FIELD_TYPE_NOT_USED = "34, 35, 36, 98, 99, 189, 241"; //image, text, uniqueidentifier, sql_variant, ntext, timestamp, xml
    }
}
