using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;

namespace belnetor.Sage100.Wawi.Mde.Jobs.Properties
{
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [DebuggerNonUserCode]
    internal class Resources
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        internal Resources()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    ResourceManager temp = new ResourceManager("belnetor.Sage100.Wawi.Mde.Jobs.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string ErrorMdeBelegLoad
        {
            get { return ResourceManager.GetString("ErrorMdeBelegLoad", resourceCulture); }
        }

        internal static string InfoProcessingMdeBelege
        {
            get { return ResourceManager.GetString("InfoProcessingMdeBelege", resourceCulture); }
        }

        internal static string InfoProcessingMdeBelege2Historie
        {
            get { return ResourceManager.GetString("InfoProcessingMdeBelege2Historie", resourceCulture); }
        }

        internal static string InfoProcessingMdeFreigabe
        {
            get { return ResourceManager.GetString("InfoProcessingMdeFreigabe", resourceCulture); }
        }

        internal static string InfoProcessingMdeFreigabeKommLagerFuellen
        {
            get { return ResourceManager.GetString("InfoProcessingMdeFreigabeKommLagerFuellen", resourceCulture); }
        }

        internal static string InfoProcessingMdeFreigabeLoeschen
        {
            get { return ResourceManager.GetString("InfoProcessingMdeFreigabeLoeschen", resourceCulture); }
        }

        internal static string InfoProcessingMdeRueckmeldungen
        {
            get { return ResourceManager.GetString("InfoProcessingMdeRueckmeldungen", resourceCulture); }
        }

        internal static string InfoProcessingMdeZeiten2Historie
        {
            get { return ResourceManager.GetString("InfoProcessingMdeZeiten2Historie", resourceCulture); }
        }

        internal static string InfoResetErrorMdeBelege
        {
            get { return ResourceManager.GetString("InfoResetErrorMdeBelege", resourceCulture); }
        }

        internal static string InfoResetErrorMdeRueckmeldungen
        {
            get { return ResourceManager.GetString("InfoResetErrorMdeRueckmeldungen", resourceCulture); }
        }
    }
}
