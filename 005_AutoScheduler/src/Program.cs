/*
 * Builds a host that can run as a Windows service named from the Service:Name setting or a
 * built-in default, registers Worker as a hosted service, and blocks in Run until shutdown.
 */
using AutoScheduler;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

internal class Program
{
    private static void Main(string[] args)
    {
        var builder = Host.CreateApplicationBuilder(args);
        var serviceName = builder.Configuration["Service:Name"] ?? "NorvaVel VDM Scheduler Service";

        builder.Services.AddWindowsService(options =>
        {
            options.ServiceName = serviceName;
        });

        builder.Services.AddHostedService<Worker>();

        var host = builder.Build();
        host.Run();
    }
}


namespace AutoScheduler
{
    public static class LegacyProjectInstaller
    {
        /// <summary>
        /// Starts as an empty string, so reads before any assignment return no null.
        /// </summary>
        public static string SName { get; set; } = string.Empty;
    }
}
