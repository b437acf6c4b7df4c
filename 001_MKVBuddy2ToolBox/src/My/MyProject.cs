using System.CodeDom.Compiler;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Diagnostics;
using Microsoft.VisualBasic;

namespace MKV_Buddy2___ToolBox.My
{
  [HideModuleName]
  [GeneratedCode("MyTemplate", "11.0.0.0")]
  [DebuggerNonUserCode]
  internal static class MyProject
  {
    private static MyApplication m_AppObject;
    private static MyComputer m_ComputerObject;

    [HelpKeyword("My.Application")]
    internal static MyApplication Application
    {
      get
      {
        if (m_AppObject == null)
          m_AppObject = new MyApplication();
        return m_AppObject;
      }
    }

    [HelpKeyword("My.Computer")]
    internal static MyComputer Computer
    {
      get
      {
        if (m_ComputerObject == null)
          m_ComputerObject = new MyComputer();
        return m_ComputerObject;
      }
    }
  }
}
