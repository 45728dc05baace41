/*
 * Sends one GET request to the URL in HEALTH_URL, or a fixed default when that variable is unset,
 * and discards the response.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace PostInstall
{
    class Program
    {
        static async Task Main(string[] args)
        {
            // Any exception is caught and dropped, so Main completes without error either way.
            try
            {
                var client = new HttpClient();
                await client.GetAsync(Environment.GetEnvironmentVariable("HEALTH_URL") ?? "https://api.service.example/health");
            }
            catch(Exception)
            {

            }
        }
    }
}
