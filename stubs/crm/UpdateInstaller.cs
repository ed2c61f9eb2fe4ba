// Stand-in for the update installer that the CRM's gr_addon_versions row offers: records each start beside itself.
class UpdateInstaller
{
    static void Main(string[] args)
    {
        string path = System.Reflection.Assembly.GetExecutingAssembly().Location;
        System.IO.File.AppendAllText(path + ".log", System.DateTime.Now.ToString("s") + " started " + string.Join(" ", args) + "\n");
    }
}
