// Stand-in for Microsoft DAO's RecordsetOptionEnum: the option flags passed to Database.Execute (dbFailOnError: a failing
// statement raises an error; the stand-in's Execute always does).
namespace DAO
{
    public enum RecordsetOptionEnum
    {
        dbFailOnError = 128
    }
}
