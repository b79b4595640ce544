using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Terra_Stripe.Tests
{
    /// <summary>
    /// The editor as Program.Main joins it (a shown MainForm as Program.form, then ClearUndo), a
    /// made-up ROM loaded, and a timer that answers message boxes and acts on dialogs.
    /// </summary>
    public abstract class EditorFixture : IDisposable
    {
        protected readonly MainForm form = new MainForm();
        protected readonly string rom = MakeRom(0x88000);
        private readonly Timer timer = new Timer();
        private readonly Dictionary<Form, DateTime> seen = new Dictionary<Form, DateTime>();

        /// <summary>The button a message box is answered with; OK where it has no such button.</summary>
        protected string answer = "OK";
        protected int boxes;

        /// <summary>What to do with the next modal dialog that is not a message box.</summary>
        protected Action<Form> onDialog;

        protected EditorFixture()
        {
            Program._drawMode = Program.DrawingMode.Pen;
            Program.drawEmpty = Program.drawCached = Program.debugStripes = Program.imageLoaded = false;
            Program.showNull = Program.statusBarWarning = true;
            Program.priority = null;
            // A fresh start: no ROM loaded, as the form's Load expects.
            typeof(Program).GetField("romLoaded", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, false);
            Program.form = form;
            form.Show();
            Program.ClearUndo();
            Program.changes = false;
            Program.LoadRom(rom);
            timer.Interval = 100;
            timer.Tick += this.Answer;
            timer.Start();
        }

        public void Dispose()
        {
            // Closing would ask about unsaved changes and end the program; the form is put away.
            timer.Dispose();
            form.Hide();
        }

        private void Answer(object sender, EventArgs e)
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray())
            {
                // A dialog that a failing test leaves open is closed, so the test ends.
                if (seen.ContainsKey(f))
                {
                    if (DateTime.Now - seen[f] > TimeSpan.FromSeconds(5))
                    {
                        f.Close();
                    }

                    continue;
                }

                if (f.GetType().Name == "MessageBoxForm")
                {
                    boxes++;
                    Button b = f.Controls.OfType<Button>().FirstOrDefault(c => c.Text == answer) ?? f.Controls.OfType<Button>().First();
                    b.PerformClick();
                }
                else if (onDialog != null)
                {
                    seen[f] = DateTime.Now;
                    Action<Form> act = onDialog;
                    f.BeginInvoke((Action)(() => act(f)));
                }
            }
        }

        protected static T Get<T>(object owner, string field)
        {
            return (T)owner.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        protected static void Mouse(Control control, string what, MouseButtons button, int x, int y)
        {
            typeof(Control).GetMethod("OnMouse" + what, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control, new object[] { new MouseEventArgs(button, 1, x, y, 0) });
        }

        /// <summary>A press on field tile (x1, y1), a drag to (x2, y2) and a release.</summary>
        protected void Drag(int x1, int y1, int x2, int y2, MouseButtons button = MouseButtons.Left)
        {
            PictureBox field = Get<PictureBox>(form, "pictureBox1");
            Mouse(field, "Down", button, x1 * 8 + 4, y1 * 8 + 4);
            Mouse(field, "Move", button, x2 * 8 + 4, y2 * 8 + 4);
            Mouse(field, "Up", button, x2 * 8 + 4, y2 * 8 + 4);
        }

        protected TileSelector Selector
        {
            get { return Get<TileSelector>(form, "tiles"); }
        }

        protected ToolStripMenuItem Menu(params string[] path)
        {
            ToolStripItemCollection items = form.MainMenuStrip.Items;
            ToolStripMenuItem item = null;
            foreach (string text in path)
            {
                item = items.OfType<ToolStripMenuItem>().First(i => i.Text.Replace("&", "") == text);
                items = item.DropDownItems;
            }

            return item;
        }

        protected string Status
        {
            get { return Get<ToolStripStatusLabel>(form, "toolStripStatusLabel1").Text; }
        }

        protected static ushort Cell(int x, int y)
        {
            return Program.romMap[(uint)x, (uint)y];
        }

        /// <summary>Clicks a menu item that opens a dialog, and runs act on the dialog once it is open.</summary>
        protected void Dialog(ToolStripMenuItem item, Action<Form> act)
        {
            onDialog = act;
            item.PerformClick();
            onDialog = null;
        }

        protected static void Click(Form dialog, string button)
        {
            dialog.Controls.OfType<Button>().First(b => b.Text == button).PerformClick();
        }

        protected static byte[] Stripe(int x, int y, bool vertical, bool rle, params ushort[] tiles)
        {
            int address = 0x5000 | ((y & 0x20) << 6) | ((x & 0x20) << 5) | ((y & 0x1F) << 5) | (x & 0x1F);
            int length = tiles.Length * 2 - 1;
            IEnumerable<ushort> data = rle ? tiles.Take(1) : tiles;
            return new byte[] { (byte)(address >> 8), (byte)address, (byte)((vertical ? 0x80 : 0) | (rle ? 0x40 : 0)), (byte)length }
                .Concat(data.SelectMany(t => new byte[] { (byte)t, (byte)(t >> 8) })).ToArray();
        }

        /// <summary>
        /// A headered ROM image of the given size: the decompression JSL, graphics files 0x28-0x2B
        /// whose every pixel is colour 1, colour words, every pointer at misc 1's image ($0A8000),
        /// and with room for it an image saved as "Saved" at $108000 that tileset image 0 uses.
        /// </summary>
        protected static string MakeRom(int size, int lockByte = 0)
        {
            byte[] image = new byte[0x200 + size];
            Action<int, byte[]> put = (pc, bytes) => bytes.CopyTo(image, 0x200 + pc);
            put(0x2A4B, new byte[] { 0x22, 0x28, 0xBA, 0x00 });
            put(0x4000, new byte[] { 0xEB, 0xFF, 0xFF, 0x00, 0xEB, 0xFF, 0xFF, 0x00, 0xFF });
            for (int n = 0x28; n < 0x2C; n++)
            {
                put(0x3992 + n, new byte[] { 0x00 });
                put(0x39C4 + n, new byte[] { 0xC0 });
            }

            for (int i = 0x30E0; i < 0x36A0; i += 2)
            {
                put(i, new byte[] { (byte)(i * 7), (byte)(i & 0x7F) });
            }

            put(0x50000, Stripe(10, 10, false, false, 0x0001, 0x0402, 0x0803, 0x2C04).Concat(Stripe(20, 12, true, true, 0x0005, 0x0005, 0x0005)).Concat(new byte[] { 0xFF }).ToArray());
            int saved = 0x108000 + 8 + 8 + 1 + 5 + 1;
            for (int i = 0; i < 86 + 45; i++)
            {
                int address = i == 86 && size > 0x80000 ? saved : 0x0A8000;
                put((i < 86 ? 0x04D0 + 3 * i : 0x29000 + 3 * (i - 86)), new byte[] { (byte)address, (byte)(address >> 8), (byte)(address >> 16) });
            }

            if (size > 0x80000)
            {
                byte[] body = "@STRIPE1\0Saved\0".Select(c => (byte)c).Concat(Stripe(1, 6, false, false, 0x0007, 0x0008)).Concat(new byte[] { 0xFF }).ToArray();
                int n = body.Length - 1;
                put(0x80000, new byte[] { (byte)'S', (byte)'T', (byte)'A', (byte)'R', (byte)n, (byte)(n >> 8), (byte)~n, (byte)(~n >> 8) }.Concat(body).ToArray());
            }

            image[0x81BF] = (byte)lockByte;
            string path = Path.GetTempFileName();
            File.WriteAllBytes(path, image);
            return path;
        }
    }
}
