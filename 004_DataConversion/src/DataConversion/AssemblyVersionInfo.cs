namespace DataConversion
{
    // The version of this assembly, as report headers show it.
    internal class AssemblyVersionInfo
    {
        public string Version => typeof(AssemblyVersionInfo).Assembly.GetName().Version.ToString();
    }
}
