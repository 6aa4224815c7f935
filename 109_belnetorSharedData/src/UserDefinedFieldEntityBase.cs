namespace belnetor.Shared.Data
{
    /// <summary>
    /// Entity that carries the user-defined fields of its class (USysClassFields.Class =
    /// UserDefinedFieldsClassName) besides its own properties.
    /// </summary>
    public abstract class UserDefinedFieldEntityBase : belnetor.Data.DapperEntity
    {
        [SqlIgnoreProperty]
        public abstract string UserDefinedFieldsClassName { get; }

        [SqlIgnoreProperty]
        public virtual UserDefinedFieldsCollection UserDefinedFields { get; set; } = new UserDefinedFieldsCollection("undefined");
    }
}
