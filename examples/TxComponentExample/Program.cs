// The video controls (015) against the running NVR service: a TxNVRPlayer logs in on 127.0.0.1, asks
// for the recorded cameras, gives the first two a TxNVRDisplay tile each and plays them from the start
// of their recordings, the second tile with its sound on (AudioOn); a TxNVRFile control sits beside the
// tiles. Each second it prints the recording time that each tile shows and the audio frames that the
// player has had for the second tile; it closes after 15 seconds.
//   mono TxComponentExample.exe [port [user password]]
// Without arguments it logs in as the service's default config does (port 34000, Basic.MD5UID/MD5PWD).
using System;
using System.Drawing;
using System.Windows.Forms;
using AlneNix;
using TxComponent;

static class Program
{
    [STAThread]
    static int Main(string[] args)
    {
        CConfig.BasicSettings login = new CConfig().Basic;
        int port = args.Length > 0 ? int.Parse(args[0]) : login.TCPListenPort;
        string user = args.Length > 2 ? args[1] : login.MD5UID, password = args.Length > 2 ? args[2] : login.MD5PWD;

        var form = new Form { Text = "TxComponent example", ClientSize = new Size(980, 300) };
        var tiles = new TxNVRDisplay[2];
        for (int n = 0; n < tiles.Length; n++)
        {
            tiles[n] = new TxNVRDisplay { ShowNo = n, Location = new Point(4 + n * 364, 4), Size = new Size(360, 292) };
            form.Controls.Add(tiles[n]);
        }
        var file = new TxNVRFile { Location = new Point(732, 4), Size = new Size(244, 292) };
        form.Controls.Add(file);

        var player = new TxNVRPlayer();
        int shown = 0, result = 1, audio = 0;
        tiles[1].AudioOn = true;
        player.OnAudioFrame += (s, e) => { if (e.Frame.ShowNo == 1) audio++; };
        player.OnLogin += (s, e) =>
        {
            Console.WriteLine("login {0}", e.LoginOK ? "accepted" : "refused");
            if (e.LoginOK)
                player.Cmd.NVR_GetStorageMacList();
        };
        player.OnStorageMacList += (s, e) => form.BeginInvoke((MethodInvoker)delegate
        {
            shown = Math.Min(tiles.Length, e.StorageMacList.Count);
            for (int n = 0; n < shown; n++)
            {
                TxStruct.StorageMacInfo camera = e.StorageMacList[n];
                Console.WriteLine("camera {0} ({1}, {2}): recorded {3} to {4}", camera.RecNo, camera.MAC, camera.CameraName,
                    CNVRTime.TimeStampToFormat(camera.StartTime, "HH:mm:ss"), CNVRTime.TimeStampToFormat(camera.EndTime, "HH:mm:ss"));
                tiles[n].RecNo = camera.RecNo;
                tiles[n].MAC = camera.MAC;
                tiles[n].CameraName = camera.CameraName;
                player.AddNVRDisplay(tiles[n]);
            }
            file.CameraName = shown > 0 ? e.StorageMacList[0].CameraName : "";
            file.ShowNoData();
            player.Open(e.StartTime, e.EndTime, e.StartTime);
            player.Play(e.StartTime, TxEnum.PlaybackWay.Forward);
        });

        // On Linux the tiles' direct output (gdi32's SetDIBitsToDevice) is a stand-in that draws
        // nothing, and libgdiplus paints no 24-bit bitmap written through LockBits: so the example
        // also puts a 32-bit copy of each tile's last picture (GetCaptureBmp) up as its background.
        var timer = new Timer { Interval = 200 };
        int ticks = 0;
        timer.Tick += (s, e) =>
        {
            for (int n = 0; n < shown; n++)
            {
                Bitmap bmp;
                int time;
                tiles[n].GetCaptureBmp(out bmp, out time);
                if (bmp == null)
                    continue;
                Image old = tiles[n].picDisplay.BackgroundImage;
                tiles[n].picDisplay.BackgroundImage = new Bitmap(bmp);
                bmp.Dispose();
                if (old != null)
                    old.Dispose();
                result = 0;
                if (ticks % 5 == 0)
                    Console.WriteLine("tile {0} (camera {1}): {2}", n, tiles[n].RecNo, CNVRTime.TimeStampToFormat(time, "HH:mm:ss"));
            }
            if (ticks % 5 == 0 && audio > 0)
                Console.WriteLine("tile 1: {0} audio frames", audio);
            if (++ticks == 75)
                form.Close();
        };
        form.Shown += (s, e) =>
        {
            player.Connect("127.0.0.1", port, user, password);
            timer.Start();
        };
        Application.Run(form);
        timer.Dispose();
        player.Dispose();
        return result;
    }
}
