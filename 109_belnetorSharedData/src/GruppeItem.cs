//+: GruppeItem
namespace belnetor.Shared.Data
{
    /// <summary>
    /// Entity whose user-defined fields use the name "Gruppe"; it holds the group both as string
    /// Gruppe and as number GruppeInt, and nothing here keeps the two in step.
    /// </summary>
    public class GruppeItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName
        {
            get { return "Gruppe"; }
        }

        public int Typ{get; set;}
        public string Gruppe{get; set;}
        public int GruppeInt{get; set;}
        public short Mandant{get; set;}
        public string Bezeichnung{get; set;}
        public string Tag{get; set;}
        public string Memo{get; set;}

    }
}
