/*
 * Plain container carrying a string, an integer and a boolean value together.
 */
namespace belnetor.Mde.Next
{
    public class UserInputPopUpValues
    {
        public string ValueString { get; set; } 

        public int ValueInteger { get; set; }
        public bool ValueBool { get; set; }
    }
}
