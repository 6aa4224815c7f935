/*
 * Holds an optional transform configuration and an optional save configuration for Beleg helpers,
 * set through one of the constructors or the properties.
 */
namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    public class BelegHelperBehaviourConfiguration
    {
        /// <summary>
        /// Leaves both configurations null; the other two constructors chain here and set one each.
        /// </summary>
        public BelegHelperBehaviourConfiguration()
        { }

        /// <summary>
        /// Init with TransformConfig
        /// </summary>
        /// <param name="belegTransformConfiguration"></param>
        public BelegHelperBehaviourConfiguration(BelegTransformBehaviourConfiguration belegTransformConfiguration) : this()
        {
            // Only the transform configuration is set here, so BelegSaveConfiguration stays null
            // until a caller assigns it.
            BelegTransformConfiguration = belegTransformConfiguration;
        }

        /// <summary>
        /// Init with SaveConfig
        /// </summary>
        /// <param name="belegSaveConfiguration"></param>
        public BelegHelperBehaviourConfiguration(BelegSaveBehaviourConfiguration belegSaveConfiguration) : this()
        {
            // The transform configuration stays null when this constructor is used.
            BelegSaveConfiguration = belegSaveConfiguration;
        }

        /// <summary>
        /// TransformConfig
        /// </summary>
        public BelegTransformBehaviourConfiguration BelegTransformConfiguration { get; set; }

        /// <summary>
        /// SaveConfig
        /// </summary>
        public BelegSaveBehaviourConfiguration BelegSaveConfiguration { get; set; }
    }
}
