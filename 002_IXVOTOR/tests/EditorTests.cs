/*
 * Drives the whole editor through its menus, tool strip, field mouse events and dialogs on the
 * made-up ROM the fixture loads. Each test then checks the map words, status text, title, ROM
 * bytes or counted message boxes that result. Every test starts from the fixture's fresh form and
 * ROM file. Most first load misc image 1, whose two stripes put 0x0001, 0x0402, 0x0803 and 0x2C04
 * at (10..13, 10) and three 0x0005 words down column 20 from row 12. Drag turns a tile into the
 * pixel tile * 8 + 4, so a pixel such as (80, 80) lies in tile (10, 10).
 */
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using IXVOTOR.File;
using IXVOTOR.SMW;
using Xunit;

namespace Terra_Stripe.Tests
{
    public class EditorTests : EditorFixture
    {
        private Bitmap Field
        {
            get { return (Bitmap)Get<PictureBox>(form, "pictureBox1").Image; }
        }

        private ToolStripItemCollection Tools
        {
            get { return Get<ToolStrip>(Selector, "toolStrip1").Items; }
        }

        /// <summary>
        /// Counts the cells of the 64 by 64 map holding word, walking index c as x = c % 64 and y =
        /// c / 64.
        /// </summary>
        private static int Count(ushort word)
        {
            return Enumerable.Range(0, 64 * 64).Count(c => Cell(c % 64, c / 64) == word);
        }

        /// <summary>
        /// Loads misc image 1 straight through Program, without the Load Image dialog.
        /// </summary>
        private void LoadMisc1()
        {
            Program.LoadImage(Program.ImageType.MiscImage, 1);
        }

        [Fact]
        public void LoadRomReadsThePointerTablesAndTheSavedImages()
        {
            // The fixture's load of a headered, expanded ROM raises no message box.
            Assert.Equal(0, boxes);
            Assert.Equal("ROM loaded.", Status);
            Program.ImageData saved = Assert.Single(Program.customImages);
            Assert.Equal("Saved", saved.name);
            Assert.True(saved.referenced);
            // $108017 is $108000 plus the 8-byte tag, the 9 bytes of "@STRIPE1\0" and the 6 bytes
            // of "Saved\0", as MakeRom builds it.
            Assert.Equal("$108017 - Saved", Program.imageNames[0]);
            Assert.Equal("$0A8000 - (Unknown)", Program.imageNames[1]);
            Assert.Equal("$0A8000 - Title screen", Program.miscImageNames[1]);
        }

        [Fact]
        public void LoadRomRefusesUnheaderedAndLockedRomsAndWarnsOfAnUnexpandedOne()
        {
            // A copy with the 0x200-byte header cut off, and then a ROM with lock byte 0x42, must
            // each be refused with a box, and the fixture's ROM stays loaded.
            string unheadered = Path.GetTempFileName();
            System.IO.File.WriteAllBytes(unheadered, System.IO.File.ReadAllBytes(rom).Skip(0x200).ToArray());
            Program.LoadRom(unheadered);
            Program.LoadRom(MakeRom(0x88000, 0x42));
            Assert.Equal(2, boxes);
            Assert.Equal("Failed to load ROM.", Status);
            Assert.Equal(rom, Program.romName);

            // A 0x80000-byte ROM loads with a warning box; MakeRom writes the saved image only
            // above that size, so none is found.
            Program.LoadRom(MakeRom(0x80000));
            Assert.Equal(3, boxes);
            Assert.Empty(Program.customImages);
        }

        [Fact]
        public void LoadImageShowsTheChosenImageAndOpensTheTileSelector()
        {
            Dialog(Menu("File", "Load Image..."), d =>
            {
                Get<TabControl>(d, "tabControl1").SelectedIndex = 1;
                Get<ListBox>(d, "miscList").SelectedIndex = 1;
                Click(d, "Load");
            });
            // The RLE stripe's length byte is 5, one word repeated to 3 cells at rows 12 to 14, so
            // row 15 stays null.
            Assert.Equal(new ushort[] { 0x0001, 0x0402, 0x0803, 0x2C04, 0x0005, 0x0005, 0xFFFF }, new[] { Cell(10, 10), Cell(11, 10), Cell(12, 10), Cell(13, 10), Cell(20, 12), Cell(20, 14), Cell(20, 15) });
            Assert.Equal("Terra Stripe - Title screen", form.Text);
            // An image reached through a pointer table can be repointed; once the saved image from
            // tab 2 is loaded, repointing is not possible.
            Assert.True(Program.RepointPossible());
            Assert.True(Selector.Visible);

            Dialog(Menu("File", "Load Image..."), d =>
            {
                Get<TabControl>(d, "tabControl1").SelectedIndex = 2;
                Get<ListBox>(d, "savedList").SelectedIndex = 0;
                Click(d, "Load");
            });
            Assert.Equal("Saved", Program.pointedImageName);
            Assert.False(Program.RepointPossible());
            Assert.Equal(0x0007, Cell(1, 6));
        }

        [Fact]
        public void TheTileSelectorPicksWhatThePenBucketAndTakeDraw()
        {
            LoadMisc1();
            // A tile picked in the selector is drawn with palette 3 and X flip: 0x4DA3 holds X
            // flip 0x4000 and palette 3 as 0x0C00.
            Mouse(Get<PictureBox>(Selector, "tilesBox"), "Down", MouseButtons.Left, 152, 80);
            Get<NumericUpDown>(Selector, "paletteBox").Value = 3;
            Get<CheckBox>(Selector, "flipXBox").Checked = true;
            // A pen drag sets only the cells under the press and the move, here (30, 30) and (31,
            // 30).
            Drag(30, 30, 31, 30);
            Assert.Equal(new ushort[] { 0x4DA3, 0x4DA3 }, new[] { Cell(30, 30), Cell(31, 30) });
            Assert.True(Program.changes);

            // A right click takes the word under it, 0x2C04, and its priority bit 0x2000 ticks the
            // priority box.
            Drag(13, 10, 13, 10, MouseButtons.Right);
            Assert.True(Get<CheckBox>(Selector, "priorityBox").Checked);
            Tools[1].PerformClick();
            Drag(0, 0, 0, 0);
            // The bucket at (0, 0) fills the empty area: 4096 cells less 9 taken (7 from the
            // stripes, 2 just drawn), plus the 0x2C04 already at (13, 10), makes 4096 - 8.
            Assert.Equal(4096 - 8, Count(0x2C04));

            // With the empty box ticked the pen draws the null word 0xFFFF.
            Get<CheckBox>(Selector, "emptyBox").Checked = true;
            Tools[0].PerformClick();
            Drag(5, 5, 5, 5);
            Assert.Equal(0xFFFF, Cell(5, 5));
        }

        [Fact]
        public void SelectionMovesCopiesPastesAndDeletes()
        {
            LoadMisc1();
            Tools[2].PerformClick();
            Drag(10, 10, 11, 10);
            Assert.Equal(Program.DrawingMode.Move, Program.drawMode);
            // Grabbed on its second tile, not its corner: one tile to the right, then on.
            Drag(11, 10, 12, 10);
            Drag(12, 10, 16, 20);
            // Back on the pen the moved tiles are placed: the last drag held their right tile,
            // moving it from 12 to 16, so they land at (15..16, 20) and their old cells are
            // cleared.
            Tools[0].PerformClick();
            Assert.Equal(new ushort[] { 0xFFFF, 0xFFFF, 0x0001, 0x0402 }, new[] { Cell(10, 10), Cell(11, 10), Cell(15, 20), Cell(16, 20) });

            Tools[2].PerformClick();
            Drag(12, 10, 13, 10);
            // Copy then Delete clears the selected pair; after Paste the drag from (12, 10)
            // carries the copy by its left tile to (12, 30).
            Menu("Edit", "Copy").PerformClick();
            Menu("Edit", "Delete").PerformClick();
            Assert.Equal(new ushort[] { 0xFFFF, 0xFFFF }, new[] { Cell(12, 10), Cell(13, 10) });
            Menu("Edit", "Paste").PerformClick();
            Drag(12, 10, 12, 30);
            Tools[0].PerformClick();
            Assert.Equal(new ushort[] { 0xFFFF, 0x0803, 0x2C04 }, new[] { Cell(12, 10), Cell(12, 30), Cell(13, 30) });
        }

        [Fact]
        public void UndoAndRedoStepThroughTheStrokes()
        {
            LoadMisc1();
            Drag(30, 30, 30, 30);
            ushort drawn = Cell(30, 30);
            // Undo sets (30, 30) back to null and leaves nothing more to undo.
            Menu("Edit", "Undo").PerformClick();
            Assert.Equal(0xFFFF, Cell(30, 30));
            Assert.False(Menu("Edit", "Undo").Enabled);
            Menu("Edit", "Redo").PerformClick();
            Assert.Equal(drawn, Cell(30, 30));
        }

        [Fact]
        public void ChangePriorityAsksThenSetsEveryTile()
        {
            LoadMisc1();
            // With No answered, the map stays as it was.
            answer = "No";
            Menu("Edit", "Change Priority", "Set Image to High Priority").PerformClick();
            Assert.Equal(0x0001, Cell(10, 10));
            answer = "Yes";
            Menu("Edit", "Change Priority", "Set Image to High Priority").PerformClick();
            // High priority sets 0x2000 on each drawn word, 0x0001 becoming 0x2001 and 0x2C04
            // unchanged, and leaves null cells at 0xFFFF; low priority then clears it, 0x2C04
            // becoming 0x0C04.
            Assert.Equal(new ushort[] { 0x2001, 0x2C04, 0xFFFF }, new[] { Cell(10, 10), Cell(13, 10), Cell(0, 0) });
            Menu("Edit", "Change Priority", "Set Image to Low Priority").PerformClick();
            Assert.Equal(0x0C04, Cell(13, 10));
            Assert.True(Program.changes);
        }

        [Fact]
        public void ViewChoicesRedrawTheField()
        {
            LoadMisc1();
            // Pixel (80, 80) is in tile (10, 10), word 0x0001 with no priority bit, so showing
            // only high priority paints it in the colour checked next.
            Assert.Equal(Color.FromArgb(0xE8, 0xF0, 0xF8), Field.GetPixel(80, 80));
            Menu("View", "Priorities", "Show High Priority").PerformClick();
            Assert.Equal(Color.FromArgb(0x80, 0x00, 0x80), Field.GetPixel(80, 80));
            Menu("View", "Priorities", "Show All Priorities").PerformClick();

            Menu("View", "Background Color", "Sky").PerformClick();
            // Pixel (0, 0) is in a null cell: white while null tiles are shown, the sky colour
            // once they are hidden.
            Assert.Equal(Color.FromArgb(0x00, 0x60, 0xB8), Field.GetPixel(1, 0));
            Assert.Equal(Color.FromArgb(0xFF, 0xFF, 0xFF), Field.GetPixel(0, 0));
            Menu("View", "Show Null Tiles").PerformClick();
            Assert.Equal(Color.FromArgb(0x00, 0x60, 0xB8), Field.GetPixel(0, 0));

            // (88, 80) is in tile (11, 10), word 0x0402 with palette 1, which changes colour under
            // the castle palette.
            Color forest = Field.GetPixel(88, 80);
            Menu("View", "Palette", "Castle").PerformClick();
            Assert.NotEqual(forest, Field.GetPixel(88, 80));

            Menu("View", "Show Palette").PerformClick();
            PaletteShower palette = Get<PaletteShower>(form, "pals");
            Assert.True(palette.Visible);
            palette.Close();
            Assert.False(palette.Visible);
            Assert.False(Menu("View", "Show Palette").Checked);

            // After a stroke, a save answered No is cancelled; once Status Bar Warning is toggled
            // the second save succeeds and the box count stays at one, so it asks nothing.
            Drag(0, 0, 0, 0);
            answer = "No";
            Assert.False(Program.SaveImage(rom, "Top", false));
            Assert.Equal("Image saving cancelled.", Status);
            Menu("View", "Status Bar Warning").PerformClick();
            Assert.True(Program.SaveImage(rom, "Top", false));
            Assert.Equal(1, boxes);
        }

        [Fact]
        public void SaveImageWritesTheImageIntoFreeSpaceAndRepoints()
        {
            LoadMisc1();
            // A table image that fails to load leaves the loaded one as the one to repoint.
            Program.imagePointers[5] = new SnesAddress(true, 0x00C008, true);
            Assert.False(Program.LoadImage(Program.ImageType.TilesetImage, 5));
            Dialog(Menu("File", "Save Image..."), d =>
            {
                // The dialog offers the loaded image's name, which is replaced with New.
                Assert.Equal("Title screen", Get<TextBox>(d, "nameBox").Text);
                Get<TextBox>(d, "nameBox").Text = "New";
                Click(d, "Save");
            });

            Program.ImageData saved = Program.customImages.Last();
            Assert.True(saved.referenced);
            byte[] bytes = System.IO.File.ReadAllBytes(rom);
            // The old saved block at 0x80000 is 8 tag bytes and 24 body bytes (15 of text, 8 of
            // stripe, one 0xFF), 0x20 in all, so the new one starts at file offset 0x200 +
            // 0x80020.
            int tag = saved.ratsAddress.Address.romAddress;
            Assert.Equal(0x200 + 0x80020, tag);
            Assert.Equal("STAR", Encoding.ASCII.GetString(bytes, tag, 4));
            Assert.Equal("@STRIPE1\0New\0", Encoding.ASCII.GetString(bytes, tag + 8, 13));
            // File bytes 0x06D3 to 0x06D5 are misc image 1's little-endian pointer (0x200 + 0x04D0
            // + 3 * 1), now aimed at the new data.
            Assert.Equal(saved.dataAddress.snesAddress, bytes[0x06D3] | (bytes[0x06D4] << 8) | (bytes[0x06D5] << 16));

            // Reloading misc image 1 follows that pointer to the saved copy, which keeps 0x2C04 at
            // (13, 10).
            Program.LoadImage(Program.ImageType.MiscImage, 1);
            Assert.Equal("New", Program.pointedImageName);
            Assert.Equal(0x2C04, Cell(13, 10));
        }

        [Fact]
        public void ExportThenImportGivesTheSameImage()
        {
            LoadMisc1();
            // The pen sets only (40, 40) and (45, 40), so with the 7 stripe tiles 9 cells are not
            // null.
            Drag(40, 40, 45, 40);
            string stim = Path.GetTempFileName();
            Program.ExportImage(stim);
            // Loading the saved image first changes the map, so the import alone must bring the
            // exported cells back.
            Program.LoadImage(Program.customImages[0].dataAddress);
            Program.LoadImage(stim);
            Assert.Equal(new ushort[] { 0x0001, 0x0005, Cell(40, 40), Cell(40, 40) }, new[] { Cell(10, 10), Cell(20, 14), Cell(45, 40), Cell(40, 40) });
            Assert.Equal(4096 - 9, Count(0xFFFF));
        }

        [Fact]
        public void ImageDeleterAsksThenZeroesTheSavedImage()
        {
            answer = "Yes";
            Dialog(Menu("File", "Image Deleter..."), d =>
            {
                Get<ListView>(d, "imageList").Items[0].Selected = true;
                Click(d, "Delete");
                Assert.Empty(Get<ListView>(d, "imageList").Items);
                Click(d, "Close");
            });
            Assert.Equal(1, boxes);
            Assert.Empty(Program.customImages);
            // The whole 0x20-byte saved block at file offset 0x200 + 0x80000 is zeroed.
            Assert.All(System.IO.File.ReadAllBytes(rom).Skip(0x80200).Take(0x20), b => Assert.Equal(0, b));
        }

        [Fact]
        public void DebugModeFindsFreeSpaceAndShowsTheStripes()
        {
            string found = null;
            onDialog = d =>
            {
                // Size 10 fits right after the 0x20-byte saved block at $108000, hence $108020;
                // 8000 fits nowhere.
                Get<TextBox>(d, "sizeBox").Text = "10";
                Click(d, "Find");
                found = Get<Label>(d, "resultLabel").Text;
                Get<TextBox>(d, "sizeBox").Text = "8000";
                Click(d, "Find");
                found += " " + Get<Label>(d, "resultLabel").Text;
                d.Close();
            };
            RomFile file = new RomFile(rom);
            FreeSpace free = new FreeSpace(file);
            file.Close();
            new FreeSpaceFinder(free).ShowDialog(form);
            Assert.Equal("Free space at $108020. Nothing that big is free.", found);

            // With debug on and Show Stripes on Load, stripes are tinted: tile (10, 10) of the
            // first red, tile (20, 14) of the second green.
            Assert.True(form.EnableDebug());
            Menu("View", "Show Stripes on Load").PerformClick();
            LoadMisc1();
            Assert.Equal(Color.FromArgb(0xFF, 0x40, 0x40), Field.GetPixel(80, 80));
            Assert.Equal(Color.FromArgb(0x40, 0xFF, 0x40), Field.GetPixel(160, 112));
        }

        [Fact]
        public void AboutShowsTheNameAndExitAsksAboutUnsavedChanges()
        {
            string title = null;
            Dialog(Menu("Help", "About..."), d =>
            {
                title = Get<Label>(d, "titleLabel").Text;
                Click(d, "OK");
            });
            Assert.Equal("Terra Stripe", title);

            // Unsaved changes make Exit ask; answering No keeps the program running.
            Program.changes = true;
            answer = "No";
            Menu("File", "Exit").PerformClick();
            Assert.Equal(1, boxes);
            Assert.False(Program.closing);
        }
    }
}
