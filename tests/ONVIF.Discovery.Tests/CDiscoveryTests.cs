/*
 * Starts a simulated ONVIF camera that answers discovery on port 3702, then waits for the shared
 * CDiscovery search to report that camera's service address.
 */
using System.Threading;
using ONVIF;
using OnvifPtzCamera;
using Xunit;

namespace ONVIF.Discovery.Tests
{
    public class CDiscoveryTests
    {
        [Fact]
        public void TheSearchReportsTheCamerasServiceAddress()
        {
            using (var camera = new OnvifCamera(0, 3702, "admin", "admin", "Profile_1"))
            using (var found = new ManualResetEventSlim())
            {
                camera.Start();
                CDiscovery.Instance.OnFindDevice += uri =>
                {
                    // Other devices on the network may be reported too, and only the camera's own
                    // address ends the wait.
                    if (uri == camera.ServiceUri) found.Set();
                };
                // The search probes every 5 s.
                Assert.True(found.Wait(12000));
            }
        }
    }
}
