// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Data.Entities.EntitySaveOptions: how an entity item is saved.
namespace Renlarex.OfficeLine.Data.Entities
{
    public enum EntitySaveOptions
    {
        None = 0,
        // 053 saves a company setting with it (an update of the row)
        SaveTo = 1,
        ForceDatabaseSave = 4,
        // 086 saves a production order whose empty user fields are left as they are
        IgnoreNullableUserDefinedFieldsNovalid = 8,
        // name of the availability (101)
        SaveAnyway = ForceDatabaseSave,
        // 015 saves a count-list position without raising the entity's events
        NoFire = 16
    }
}
