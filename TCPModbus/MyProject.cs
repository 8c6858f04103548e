using System.IO;

namespace TCPModbus.My
{
    /// <summary>
    /// What the VB project this part was decompiled from had as My.Application: the folder the
    /// program runs from.
    /// </summary>
    internal static class MyProject
    {
        internal static class Application
        {
            internal static class Info
            {
                internal static string DirectoryPath => Path.GetDirectoryName(typeof(MyProject).Assembly.Location);
            }
        }
    }
}
