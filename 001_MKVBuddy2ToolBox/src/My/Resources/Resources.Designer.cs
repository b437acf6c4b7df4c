using MKV_Buddy2___ToolBox.My.Resources;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace MKV_Buddy2___ToolBox.My.Resources
{
  [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
  [DebuggerNonUserCode]
  [HideModuleName]
  internal static class Resources
  {
    private static ResourceManager resourceMan;
    private static CultureInfo resourceCulture;

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal static ResourceManager ResourceManager
    {
      get
      {
        if (object.ReferenceEquals((object) MKV_Buddy2___ToolBox.My.Resources.Resources.resourceMan, (object) null))
          MKV_Buddy2___ToolBox.My.Resources.Resources.resourceMan = new ResourceManager("MKV_Buddy2___ToolBox.Resources", typeof (MKV_Buddy2___ToolBox.My.Resources.Resources).Assembly);
        return MKV_Buddy2___ToolBox.My.Resources.Resources.resourceMan;
      }
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    internal static CultureInfo Culture
    {
      get
      {
        return MKV_Buddy2___ToolBox.My.Resources.Resources.resourceCulture;
      }
      set
      {
        MKV_Buddy2___ToolBox.My.Resources.Resources.resourceCulture = value;
      }
    }
  }
}
