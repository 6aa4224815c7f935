/*
 * Holds two save flags, AbbruchBeiWarnung and RecalcBeforeSave, both true unless a caller sets
 * them to false.
 */
namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    public class BelegSaveBehaviourConfiguration
    {
        public BelegSaveBehaviourConfiguration()
        {
            AbbruchBeiWarnung = true;
            RecalcBeforeSave = true;
        }

        public bool AbbruchBeiWarnung { get; set; }

        public bool RecalcBeforeSave { get; set; }
    }
}
