/*
 * Draws an 800x600 plan into a bitmap: a beige background, a thick brown outer wall and a vertical
 * dividing line. It shows the plan in a csMap that fills a form. The plan image and both icons are
 * handed to the map in the form's Shown handler, once the form and map are on screen.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using melreVan;

namespace melreVanExample
{
    /// <summary>
    /// A window holding a csMap with a drawn map image and two icons, the panel one in alarm.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Bitmap plan = new Bitmap(800, 600);
            using (Graphics g = Graphics.FromImage(plan))
            {
                g.Clear(Color.Beige);
                g.DrawRectangle(new Pen(Color.SaddleBrown, 8), 40, 40, 720, 520);
                g.DrawLine(new Pen(Color.SaddleBrown, 4), 400, 40, 400, 560);
            }

            csMap map = new csMap { Dock = DockStyle.Fill, MapName = "Car park" };
            Form form = new Form { Text = "melreVan map", Size = new Size(800, 600) };
            form.Controls.Add(map);
            form.Shown += (s, e) =>
            {
                map.MapIamge = plan;
                // CreateMapIcon takes an id, a label, a position, a size, a value of 0 and an icon
                // type; the icons reach the map only through the AddMapIcons call below.
                csMapIcon car = map.CreateMapIcon("car1", "Car 1", new PointF(0.25f, 0.5f), new SizeF(0.06f, 0.06f), 0, csMapIcon.enumMapIconType.CAR);
                csMapIcon panel = map.CreateMapIcon("led1", "Panel 1", new PointF(0.7f, 0.4f), new SizeF(0.06f, 0.06f), 0, csMapIcon.enumMapIconType.LED_PANEL);
                map.AddMapIcons(new List<csMapIcon> { car, panel });
                // The panel's alarm flag is set only after AddMapIcons, so it changes an icon that
                // is already on the map.
                panel.IS_ALARM = true;
            };
            Application.Run(form);
        }
    }
}
