/*
 * Holds one parsed progress reading, which mod_Main joins with Seperator into a status record.
 */
using System;

namespace MKV_Buddy2___ToolBox
{
    class cls_OutPut
    {
        public string Type;
        public string File;
        public string Percent;
        /// <summary>
        /// Numeric form of Percent; the estimated total time is computed only when it is above
        /// zero.
        /// </summary>
        public double Percent_Value;
        public string Endtime;
        public string Runtime;
        public string FPS;
        public string Seperator;
        public cls_OutPut()
        {
            Type = "";
            File = "";
            Percent = "";
            Percent_Value = 0.0d;
            Endtime = "";
            Runtime = "";
            FPS = "";
            Seperator = "|";
        }
    }
}
