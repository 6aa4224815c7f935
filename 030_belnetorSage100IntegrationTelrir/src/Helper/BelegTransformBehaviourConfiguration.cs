/*
 * Holds a single transform flag, IgnoreCheckZielbelegartFuerKommissionierung, which is stored in a
 * private backing field that starts false, so by default the flag is not set.
 */
namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    public class BelegTransformBehaviourConfiguration
    {
        private bool ignoreCheckZielbelegartFuerKommissionierung = false;

        public BelegTransformBehaviourConfiguration()
        { }

        public bool IgnoreCheckZielbelegartFuerKommissionierung
        {
            get => ignoreCheckZielbelegartFuerKommissionierung;
            set => ignoreCheckZielbelegartFuerKommissionierung = value;
        }
    }
}
