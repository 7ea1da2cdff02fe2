using System;

namespace Collaboration
{
    /// <summary>
    /// The address of the web service that every cloud document and issue request goes to, read
    /// once: the environment variable COLLABORATION_BASE_URL where it is set (such as the local
    /// stand-in server of stubs/ForgeServer), else the service's own address.
    /// </summary>
    internal static class Service
    {
        internal static readonly string BaseUrl = Environment.GetEnvironmentVariable("COLLABORATION_BASE_URL") ?? "https://developer.api.autodesk.com/";
    }
}
