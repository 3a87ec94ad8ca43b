using System.Threading;
using PTZCameraSim;
using PTZProvider;
using UVCPTZProvider;
using Xunit;

namespace UVCPTZProvider.Tests {
    public class UVCPTZProviderTests {
        [Fact]
        public void ConnectWithoutFilterThrows() {
            var ex = Assert.Throws<PTZException>(() => new global::UVCPTZProvider.UVCPTZProvider().Connect(""));
            Assert.Equal("This camera does not support UVC PTZ control", ex.Message);
        }

        // The host hands the capture filter to SetFilter; here the stand-in camera control.
        [Fact]
        public void AbsoluteSteppedAndHomeMovesChangeTheControl() {
            var control = new CameraControl();
            var p = new global::UVCPTZProvider.UVCPTZProvider();
            p.SetFilter(control);
            p.Connect("");
            p.SetPosition2(new PTZPosition { Pan = 0.75f, Tilt = 0.25f, Zoom = 0.5f }, 1, 1);
            // Pan 0.75 and tilt 0.25 land at 50 and -50, and zoom 0.5 lands at 50, as read from
            // entry 4 of each property's values.
            Assert.Equal(new[] { 50, -50, 50 }, new[] { control.Values[CameraControlProperty.Pan][4], control.Values[CameraControlProperty.Tilt][4], control.Values[CameraControlProperty.Zoom][4] });
            Assert.Equal(0.75f, p.GetPosition().Pan);

            p.PanTilt(PanTiltCommand.TiltLeftDown, 1, 1);
            p.Zoom(ZoomCommand.ZoomOut, 1);
            Thread.Sleep(300);
            p.PanTilt(PanTiltCommand.Halt, 1, 1);
            p.Zoom(ZoomCommand.Halt, 1);
            // After both Halts, 100 ms pass before the position is sampled, and 200 ms more must
            // leave pan unchanged, so movement has stopped within that first wait.
            Thread.Sleep(100);
            var moved = p.GetPosition();
            Assert.True(moved.Pan < 0.7f && moved.Tilt > 0.3f && moved.Zoom < 0.45f);
            Thread.Sleep(200);
            Assert.Equal(moved.Pan, p.GetPosition().Pan);

            p.PanTilt(PanTiltCommand.FocusNear, 1, 1);
            p.PanTilt(PanTiltCommand.Halt, 1, 1);
            Assert.Equal(new[] { 0.5f, 0.5f, 0f }, new[] { p.GetPosition().Pan, p.GetPosition().Tilt, p.GetPosition().Zoom });
        }

        [Fact]
        public void DisconnectStopsSteppedMove() {
            var control = new CameraControl();
            var p = new global::UVCPTZProvider.UVCPTZProvider();
            p.SetFilter(control);
            p.Connect("");
            p.PanTilt(PanTiltCommand.PanLeft, 1, 1);
            Thread.Sleep(150);
            // Disconnect alone, with no Halt, must stop the pan that started 150 ms earlier.
            p.Disconnect();
            Thread.Sleep(100);
            var pan = p.GetPosition().Pan;
            Thread.Sleep(300);
            Assert.Equal(pan, p.GetPosition().Pan);
        }
    }
}
