namespace BusinessLogUpdater.My
{
    // My.MyProject.Application.Info.DirectoryPath as Visual Basic offers it: the folder of the running program.
    internal static class MyProject
    {
        internal static class Application
        {
            internal static class Info
            {
                internal static string DirectoryPath => System.IO.Path.GetDirectoryName(typeof(MyProject).Assembly.Location);
            }
        }
    }
}
