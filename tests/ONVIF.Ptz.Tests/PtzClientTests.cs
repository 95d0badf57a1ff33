/*
 * Drives a simulated ONVIF camera through PtzClient, using its IPTZControl interface, and reads
 * back the pan and tilt velocities the camera was given. Percent speeds become signed fractions,
 * with left and down negative, so 50 to the left gives -0.5.
 */
using System.Net;
using ONVIF;
using OnvifPtzCamera;
using PTZInterface;
using Xunit;

namespace ONVIF.Ptz.Tests
{
    public class PtzClientTests
    {
        [Fact]
        public void DirectionsMoveTheCameraWithSignedSpeedsAndReleaseStops()
        {
            using (var camera = new OnvifCamera(0, 0, "admin", "secret", "Profile_1"))
            {
                camera.Start();
                IPTZControl ptz = new PtzClient("admin", "secret", camera.ServiceUri, "Profile_1");
                // Each command replaces the previous motion: after PanRight the tilt is 0, and
                // after TiltUp the pan is back to 0.
                ptz.PanLeft(true, 50);
                Assert.Equal((-0.5f, 0f), (camera.Pan, camera.Tilt));
                ptz.PanRight(true, 100);
                Assert.Equal((1f, 0f), (camera.Pan, camera.Tilt));
                ptz.TiltUp(true, 25);
                Assert.Equal((0f, 0.25f), (camera.Pan, camera.Tilt));
                ptz.TiltDown(true, 75);
                Assert.Equal((0f, -0.75f), (camera.Pan, camera.Tilt));
                // Passing false releases the direction and stops both axes, whatever the speed
                // argument.
                ptz.PanLeft(false, 50);
                Assert.Equal((0f, 0f), (camera.Pan, camera.Tilt));
            }
        }

        [Fact]
        public void AWrongPasswordIsRefusedAndMovesNothing()
        {
            using (var camera = new OnvifCamera(0, 0, "admin", "secret", "Profile_1"))
            {
                camera.Start();
                IPTZControl ptz = new PtzClient("admin", "wrong", camera.ServiceUri, "Profile_1");
                // A refused login surfaces as a WebException carrying an HTTP 400 response, and
                // the camera's pan stays at 0.
                var e = Assert.Throws<WebException>(() => ptz.PanRight(true, 50));
                Assert.Equal(HttpStatusCode.BadRequest, ((HttpWebResponse)e.Response).StatusCode);
                Assert.Equal(0f, camera.Pan);
            }
        }
    }
}
