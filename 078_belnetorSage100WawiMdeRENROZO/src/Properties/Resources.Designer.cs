namespace belnetor.Sage100.Wawi.Mde.RENROZO.Properties
{
  using System.CodeDom.Compiler;
  using System.ComponentModel;
  using System.Diagnostics;
  using System.Globalization;
  using System.Resources;

  [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
  [DebuggerNonUserCode]
  internal class Resources
  {
    private static global::System.Resources.ResourceManager resourceMan;
    private static global::System.Globalization.CultureInfo resourceCulture;

    internal Resources() { }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal static global::System.Resources.ResourceManager ResourceManager
    {
      get
      {
        if (object.ReferenceEquals(resourceMan, null))
        {
          global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("belnetor.Sage100.Wawi.Mde.RENROZO.Properties.Resources", typeof(Resources).Assembly);
          resourceMan = temp;
        }
        return resourceMan;
      }
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal static global::System.Globalization.CultureInfo Culture
    {
      get { return resourceCulture; }
      set { resourceCulture = value; }
    }

    internal static string ErrFailedToGetSollBelegPositionReservierung
    {
      get { return ResourceManager.GetString("ErrFailedToGetSollBelegPositionReservierung", resourceCulture); }
    }

    internal static string ErrOnlyOneLagerPlatz
    {
      get { return ResourceManager.GetString("ErrOnlyOneLagerPlatz", resourceCulture); }
    }

    internal static string ErrorArgumentInterfaceNotImlemented
    {
      get { return ResourceManager.GetString("ErrorArgumentInterfaceNotImlemented", resourceCulture); }
    }

    internal static string ErrorMultiPalInPosRefSupported
    {
      get { return ResourceManager.GetString("ErrorMultiPalInPosRefSupported", resourceCulture); }
    }

    internal static string ErrorOnlinePpsFailedInitStCharge
    {
      get { return ResourceManager.GetString("ErrorOnlinePpsFailedInitStCharge", resourceCulture); }
    }

    internal static string ErrorOnlinePpsFailedInitStSeriennummer
    {
      get { return ResourceManager.GetString("ErrorOnlinePpsFailedInitStSeriennummer", resourceCulture); }
    }

    internal static string ErrorVerbundPaletteNotDefined
    {
      get { return ResourceManager.GetString("ErrorVerbundPaletteNotDefined", resourceCulture); }
    }

    internal static string ErrVersandeinheitBereitsFuerFaReserviert
    {
      get { return ResourceManager.GetString("ErrVersandeinheitBereitsFuerFaReserviert", resourceCulture); }
    }

    internal static string MsgMdePositionPrefix
    {
      get { return ResourceManager.GetString("MsgMdePositionPrefix", resourceCulture); }
    }
  }
}
