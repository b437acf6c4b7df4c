/*
 * Holds the tool path, its arguments and the input file name.
 */
namespace MKV_Buddy2___ToolBox
{
    class cls_CLI
    {
        public string Filename;
        public string Inputfile;
        public string Arguments;
    }
}
