/*
 * Parses the command-line arguments, runs the install, update or uninstall, and on any exception
 * writes it to standard error and returns 1.
 */
using ServiceInstaller_Net;

internal class Program
{
    private static int Main(string[] args)
    {
        try
        {
            var parameters = CustomParameters.Parse(args);
            var runner = new ServiceInstallerRunner(parameters);
            runner.Run();
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex);
            return 1;
        }
    }
}
