namespace belnetor.Sage100.Waage.Jobs.Properties
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan is null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("belnetor.Sage100.Waage.Jobs.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string InfoProcessingExportAbfBelege
        {
            get
            {
                return ResourceManager.GetString("InfoProcessingExportAbfBelege", resourceCulture);
            }
        }

        internal static string InfoProcessingPrintAbfBelege
        {
            get
            {
                return ResourceManager.GetString("InfoProcessingPrintAbfBelege", resourceCulture);
            }
        }

        internal static string InfoProcessingAbrufVerpackVDataWaage
        {
            get
            {
                return ResourceManager.GetString("InfoProcessingAbrufVerpackVDataWaage", resourceCulture);
            }
        }

        internal static string InfoProcessingImportVerpackVData
        {
            get
            {
                return ResourceManager.GetString("InfoProcessingImportVerpackVData", resourceCulture);
            }
        }

        internal static string InfoProcessingUploadVerpackVOrder
        {
            get
            {
                return ResourceManager.GetString("InfoProcessingUploadVerpackVOrder", resourceCulture);
            }
        }

        internal static string InfoProcessingPrintWiegeschein
        {
            get
            {
                return ResourceManager.GetString("InfoProcessingPrintWiegeschein", resourceCulture);
            }
        }
    }
}
