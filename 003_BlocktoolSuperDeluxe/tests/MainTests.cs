/*
 * Tests the window end to end. Each test's constructor writes blocks.txt into the program folder,
 * pointing at BIN files in a fresh temp folder, then builds and shows the form. DialogAnswerer
 * fills file dialogs with the path that Open sets, and counts and closes message boxes. Tests
 * build images with Image and Rom, click the buttons through Click, and check Status and the bytes
 * saved to disk. Dispose empties blocks.txt and deletes the folder. Parallel runs are off because
 * every test rewrites the same blocks.txt.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Blocktool_Super_Deluxe.Tests
{
	/// <summary>
	/// Drives the tool's window the way a user does: blocks.txt in the program folder, the file
	/// dialog answered with a made-up ROM, the buttons clicked.
	/// </summary>
	public sealed class MainTests : IDisposable
	{
		private const string name = "Blocktool Super Deluxe";
		private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
		private readonly string blocklist = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocks.txt");
		private readonly DialogAnswerer answerer = new DialogAnswerer();
		private readonly Main form;

		public MainTests()
		{
			Directory.CreateDirectory(folder);
			// The blank line and the tab separator check that ReadBlockList skips empty lines and
			// accepts either kind of white space.
			File.WriteAllText(blocklist, "200 " + Bin("one.bin", 0xA9, 0x01, 0x6B) + "\n\n2A1\t" + Bin("two.bin", 0xEA, 0x6B) + "\n");
			form = new Main();
			form.Show();
		}

		public void Dispose()
		{
			form.Close();
			answerer.Dispose();
			File.WriteAllText(blocklist, "");
			Directory.Delete(folder, true);
		}

		// An unheadered image with the level editor's text where it writes it.
		private static byte[] Image(int size)
		{
			byte[] image = new byte[size];
			Encoding.ASCII.GetBytes("Lunar Magic 1.65").CopyTo(image, 0x7F0A0);
			return image;
		}

		private string Rom(string file, byte[] image, bool headered)
		{
			string path = Path.Combine(folder, file);
			// A headered file gets 512 zero bytes in front, so image offsets move by 0x200 on
			// disk.
			File.WriteAllBytes(path, headered ? new byte[512].Concat(image).ToArray() : image);
			return path;
		}

		private string Bin(string file, params byte[] code)
		{
			File.WriteAllBytes(Path.Combine(folder, file), code);
			return Path.Combine(folder, file);
		}

		private void Click(string button)
		{
			((Button)form.Controls[button]).PerformClick();
		}

		private void Open(string path)
		{
			answerer.FileName = path;
			Click("openbutton");
		}

		private string Status
		{
			get { return form.Controls["statuslabel"].Text; }
		}

		[Fact]
		public void OpenRomChecksTheHeaderTheEditorTextAndThePatch()
		{
			Open(Rom("plain.smc", Image(0x80000), false));
			Assert.Equal("plain.smc is not patched yet.", Status);
			Assert.True(form.Controls["insertbutton"].Enabled);

			byte[] patched = Image(0x100000);
			Encoding.ASCII.GetBytes(name).CopyTo(patched, 0x90000);
			Open(Rom("headered.smc", patched, true));
			Assert.Equal("headered.smc is patched.", Status);

			// The text where it would stand if the header were counted: not an edited ROM.
			byte[] shifted = new byte[0x100000];
			Array.Copy(Image(0x100000), 0x7F0A0, shifted, 0x7F2A0, 16);
			Open(Rom("shifted.smc", shifted, false));
			// A file that another program holds open is refused with a message.
			using(new FileStream(Path.Combine(folder, "plain.smc"), FileMode.Open, FileAccess.Read, FileShare.None))
			{
				Open(Path.Combine(folder, "plain.smc"));
			}
			// One box comes from the shifted file and one from the locked file; neither changes
			// the status.
			Assert.Equal(2, answerer.Boxes);
			Assert.Equal("headered.smc is patched.", Status);

			// The refused file leaves the headered image loaded: Insert and Save write into it.
			Click("insertbutton");
			Click("savebutton");
			byte[] saved = File.ReadAllBytes(Path.Combine(folder, "headered.smc"));
			Assert.Equal(0x200 + 0x100000, saved.Length);
			// The area lands just past its 8-byte tag at the start of the expanded part (0x80000),
			// and the header is kept on save.
			Assert.Equal(0x200 + 0x80008, General.StringSearch(name, saved, 0));
			Assert.Equal(0x200 + 0x7F0A0, General.StringSearch("Lunar Magic", saved, 0));
			Assert.Equal(shifted, File.ReadAllBytes(Path.Combine(folder, "shifted.smc")));
		}

		[Fact]
		public void InsertWritesOneRatsAreaAtTheLowestFreePlaceInsideOneBank()
		{
			byte[] image = Image(0x100000);
			// A protected block of zeros opens the expanded area, then bank 0x10 has only 16
			// free bytes left at its end.
			Encoding.ASCII.GetBytes("STAR").CopyTo(image, 0x80000);
			// Size 0x00FF with check 0xFF00 (0xFF ^ 0xFFFF) makes a valid tag protecting 0x100
			// bytes, so 0x80000 through 0x80107 are skipped.
			image[0x80004] = 0xFF;
			image[0x80006] = 0x00;
			image[0x80007] = 0xFF;
			for(int i = 0x80108; i < 0x87FF0; i++)
			{
				image[i] = 0x01;
			}
			string path = Rom("expanded.smc", image, true);
			Open(path);

			Click("insertbutton");
			Assert.Equal("2 blocks inserted. The ROM is not saved yet.", Status);
			Click("savebutton");

			// The body is 22 name bytes + 2 + 5 × 2 + 3 + 2 = 39, written as 38 with check 0xFFD9.
			// 47 bytes don't fit in the 16 free bytes at 0x87FF0, so the search moves on to
			// 0x88000. The first code sits at 0x88000 + 42 = 0x8802A, which is address 0x11802A.
			// The second code sits 3 bytes later, at 0x8802D.
			byte[] area = Encoding.ASCII.GetBytes("STAR").Concat(new byte[] { 38, 0, 0xD9, 0xFF })
				.Concat(Encoding.ASCII.GetBytes(name)).Concat(new byte[] { 2, 0, 0x00, 0x02, 0x2A, 0x80, 0x11, 0xA1, 0x02, 0x2D, 0x80, 0x11, 0xA9, 0x01, 0x6B, 0xEA, 0x6B }).ToArray();
			byte[] saved = File.ReadAllBytes(path);
			Assert.Equal(area, saved.Skip(0x200 + 0x88000).Take(area.Length));
			Array.Copy(area, 0, image, 0x88000, area.Length);
			Assert.Equal(image, saved.Skip(0x200));
		}

		[Fact]
		public void InsertAgainReplacesTheEarlierArea()
		{
			string path = Rom("again.smc", Image(0x100000), false);
			Open(path);
			Click("insertbutton");
			File.WriteAllText(blocklist, "300 " + Bin("three.bin", 0x60));
			Click("insertbutton");
			Click("savebutton");

			byte[] saved = File.ReadAllBytes(path);
			Assert.Equal(0x80008, General.StringSearch(name, saved, 0));
			Assert.Equal(-1, General.StringSearch(name, saved, 0x80009));
			// Offset 24 skips the name and the count. The new code sits at 0x80025, and the nine
			// zeros after it show that the earlier 47-byte area, which reached 0x8002E, was
			// cleared.
			Assert.Equal(new byte[] { 0x00, 0x03, 0x25, 0x80, 0x10, 0x60, 0, 0, 0, 0, 0, 0, 0, 0, 0 }, saved.Skip(0x80008 + 24).Take(15));
		}

		[Fact]
		public void SaveWritesOnlyTheBytesThatChanged()
		{
			string path = Rom("shared.smc", Image(0x100000), true);
			Open(path);
			// Another program writes to the file while the tool has it open.
			using(FileStream file = new FileStream(path, FileMode.Open))
			{
				file.Seek(0x200 + 0x90000, SeekOrigin.Begin);
				file.WriteByte(0x77);
			}
			Click("insertbutton");
			Click("savebutton");

			byte[] saved = File.ReadAllBytes(path);
			// The outside write survives the save, so saving must write only the bytes the insert
			// changed.
			Assert.Equal(0x77, saved[0x200 + 0x90000]);
			Assert.Equal(0x200 + 0x80008, General.StringSearch(name, saved, 0));
		}

		[Fact]
		public void InsertErrorsLeaveTheImageAlone()
		{
			byte[] image = Image(0x100000);
			string path = Rom("errors.smc", image, true);
			Open(path);
			File.WriteAllText(blocklist, "200 " + Path.Combine(folder, "missing.bin"));
			Click("insertbutton");
			File.WriteAllText(blocklist, "200 one.bin\nzz one.bin\n");
			Click("insertbutton");
			Assert.Equal(2, answerer.Boxes);
			Assert.Equal("errors.smc is not patched yet.", Status);
			Click("savebutton");
			Assert.Equal(image, File.ReadAllBytes(path).Skip(0x200));

			File.WriteAllText(blocklist, "200 " + Path.Combine(folder, "one.bin"));
			// An image of exactly 0x80000 bytes has no expanded part, so the insert shows a third
			// box and leaves the image unchanged.
			byte[] unexpanded = Image(0x80000);
			path = Rom("unexpanded.smc", unexpanded, false);
			Open(path);
			Click("insertbutton");
			Assert.Equal(3, answerer.Boxes);
			Click("savebutton");
			Assert.Equal(unexpanded, File.ReadAllBytes(path));
		}
	}
}
