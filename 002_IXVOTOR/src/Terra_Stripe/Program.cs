/*
 * Runs a Windows Forms editor for layer 3 stripe images stored in a headered ROM file, and keeps
 * all editor state in static fields that the form reads and writes. LoadRom checks the ROM and
 * reads the tileset and miscellaneous image pointer tables, four graphics files and five palettes,
 * and it has to succeed before any image is loaded. LoadImage decodes a StripeImage into romMap, a
 * 64×64 Tilemap in which 0xFFFF marks an unset tile. The drawing methods then edit that map and
 * redraw fieldBmp through the form. SaveImage compresses romMap and writes it, with a name, into
 * free space, and can repoint the table entry the image came from; the undo and redo stacks hold
 * Tilemap snapshots.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Collections.Generic;
using System.Drawing;
using IXVOTOR.File;
using IXVOTOR.Graphics;
using IXVOTOR.SMW;
using IXVOTOR.Exceptions;
using IXVOTOR.Data;
using Color = IXVOTOR.Graphics.Color;
using MessageBox = System.Windows.Forms.MessageBox;

namespace Terra_Stripe
{
    public static class Program
    {
        #region Constants
        public const bool beta = false;
        /// <summary>
        /// autoDebug only chooses the default string that Main passes with the Debug key when it
        /// builds the settings.
        /// </summary>
        public const bool autoDebug = false;
        /// <summary>
        /// Capacity passed to each LimitedStack that the undo code creates.
        /// </summary>
        public const int undoSize = 10;
        #endregion
        #region Static Variables
        /// <summary>
        /// Created in Main. The drawMode setter, UpdateUndoMenus and every render method call into
        /// it, so it must exist before any of them runs.
        /// </summary>
        public static MainForm form;
        /// <summary>
        /// Background colour passed to every draw call. Bg sets it from bgColors through
        /// BgColorData's implicit conversion.
        /// </summary>
        public static GfxColor bgColor;
        /// <summary>
        /// Set only after LoadRom has filled every ROM table. Palette checks it to skip redrawing
        /// when no ROM is loaded.
        /// </summary>
        private static bool romLoaded = false;
        /// <summary>
        /// True once an image has been decoded into romMap. RenderField, Bg and UpdateStatusData
        /// check it before they touch romMap.
        /// </summary>
        public static bool imageLoaded = false;
		
		/// <summary>
		/// Image being edited: 64×64 tile words packed as the draw property describes, with 0xFFFF
		/// meaning no tile. LoadImage, Undo, Redo and ChangePriority replace the object, while
		/// PlaceTile and FillTile change it in place.
		/// </summary>
		public static Tilemap romMap = null;


		///<summary>ROM's Graphics</summary>  
		public static GfxFile romGraphics = null;

		///<summary>String containing the ROM filename</summary>  
		public static string romName = "";

		///<summary>Current Palette on the loaded ROM</summary>  
		public static int currentPalette = 0;

		///<summary>Palettes of the loaded ROM</summary>  
		public static GfxPalette[] romPalettes = null;

		///<summary>A list of the snes addresses of the images that can be loaded from the ROM</summary>  
		public static SnesAddress[] imagePointers = null;

		///<summary>Contains the names of the images now used by the ROM and their addresses</summary>  
		public static string[] imageNames = null;

		///<summary>Contains custom image names and locations found in the ROM</summary>
		public static List<ImageData> customImages;

		/// <summary>
		/// Set together with imageId whenever a ROM image is loaded, but not for imported files.
		/// SaveImage uses both to update the matching list entry after repointing.
		/// </summary>
		public static ImageType imageType;

		///<summary>ID of the image if it is part of the ROM's data</summary>  
		public static uint imageId = 0;

		///<summary>Indicates if there are unsaved changes</summary>  
		public static bool changes = false;

		///<summary>Indicates if priority should be shown</summary>  
		public static bool? priority = null;

		///<summary>Indicates if unset tiles should be shown</summary>  
		public static bool showNull = true;

		///<summary>Debug utility that lets the user see where the stripes are in the image</summary>  
		public static bool debugStripes = false;

		///<summary>Warns if part of the status bar is overwritten when saving</summary>  
		public static bool statusBarWarning = true;

		/// <summary>
		/// Turned on from the Debug setting in Main. When it is on, SaveImage reports where the
		/// image was written.
		/// </summary>
		public static bool debug = false;

		///<summary>Settings kept in settings.txt in the program folder</summary>  
		private static SSSS settings = null;
		/// <summary>
		/// Kept next to the executable. Quit writes the settings back to this path.
		/// </summary>
		private static string settingsFile = Path.Combine(Application.StartupPath, "settings.txt");

		///<summary>Stack containing the undo data</summary>  
		private static LimitedStack<Tilemap> undoStack = null;

		///<summary>Stack containing the redo data for when you have undone</summary>  
		private static LimitedStack<Tilemap> redoStack = null;

		///<summary>Indicates if the program is closing</summary>  
		public static bool closing = false;

		///<summary>Variables for the current tile that is being drawn</summary>  
		public static ushort drawTile = 0;
		/// <summary>
		/// drawTile, drawPalette and the flags below are the unpacked parts of draw. After writing
		/// any of them directly, set drawCached to false, or draw keeps returning the old packed
		/// word.
		/// </summary>
		public static byte drawPalette = 0;
		public static bool drawFlipX = false;
		public static bool drawFlipY = false;
		public static bool drawPriority = false;
		/// <summary>
		/// When true, PlaceTile and FillTile write 0xFFFF instead of draw, and the preview shows a
		/// dotted pattern instead of a tile.
		/// </summary>
		public static bool drawEmpty = false;

		///<summary>Cache for the value of the tile that is draw so it doesn't have to be calculated more than once</summary>  
		private static ushort drawCache;	

		public static SnesAddress exgfxLow = null;
		public static SnesAddress exgfxHigh = null;

		///<summary>Address of the ROM that points to the location of the current stripe image</summary>  
		public static RomAddress imagePointer = null;

		///<summary>Name of the image loaded from the ROM</summary>  
		public static string pointedImageName = "";

		///<summary>Bitmap that gets updated and put onscreen</summary>  
		private static UnsafeBitmap fieldBmp = new UnsafeBitmap(0x200, 0x200);
		#endregion
		#region Static Properties
		/// <summary>
		/// Setting the mode also updates the form's cursor, so form must exist first. Writing
		/// _drawMode directly skips the cursor change.
		/// </summary>
		public static DrawingMode drawMode {
			get {
				return _drawMode;
			}
			set {
				_drawMode = value;
				Program.form.SetCursor(value);
			}
		}
		public static DrawingMode _drawMode = DrawingMode.Pen;
		
		/// <summary>
		/// Packs the current brush into one tile word: bits 0–9 hold the tile number, 10–12 the
		/// palette, 13 priority, 14 X flip and 15 Y flip. Example: tile 0x105 with palette 3 and X
		/// flip gives 0x0105 | 0x0C00 | 0x4000 = 0x4D05.
		/// </summary>
		private static ushort draw {
			get {
				if (drawCached) {
					return drawCache;
				} else {
					ushort ret;
					ret  = (ushort)(drawTile & 0x03FF);
					ret |= (ushort)(drawFlipY     ? 0x8000 : 0);
					ret |= (ushort)(drawFlipX     ? 0x4000 : 0);
					ret |= (ushort)(drawPriority  ? 0x2000 : 0);
					ret |= (ushort)((drawPalette & 0x7) << 10);
					drawCache = ret;
					drawCached = true;
					return ret;
				}
			} set {
				// The setter reverses the packing and stores the word as the cache directly.
				// Example: 0x4D05 gives tile 0x105 and palette (0x4D05 >> 10) & 7 = 3, with X flip
				// set and Y flip and priority clear.
				drawTile		= (ushort)(value & 0x03FF);
                drawPalette		= (byte)  ((value >> 10) & 0x7);
				drawFlipY		=       ((value & 0x8000) != 0);
				drawFlipX		=       ((value & 0x4000) != 0);
				drawPriority	=       ((value & 0x2000) != 0);
				drawCache = value;
				drawCached = true;
			}
		}
		/// <summary>
		/// Cleared to make draw repack from the separate fields on its next read.
		/// </summary>
		public static bool drawCached = false;
        #endregion
        #region Concrete Methods
		/// <summary>
		/// The settings are read after the form exists because EnableDebug needs the form.
		/// ClearUndo also has to follow form creation, since it updates the form's undo menus.
		/// "true" in any letter case enables debug.
		/// </summary>
		[STAThread]
		private static void Main() {
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);
			
			form = new MainForm();
			
			settings = new SSSS(settingsFile, new string[] { "Debug" }, new string[] { autoDebug ? "true" : "false" });
			if (settings["Debug"].ToLower() == "true") {
				form.EnableDebug();
				debug = true;
			}
			
			ClearUndo();
			
			Application.Run(form);
		}
		
		/// <summary>
		/// Reads every piece of ROM data into locals and copies it into the static fields only
		/// after all checks and reads have passed, so a failure leaves the previously loaded ROM
		/// data in place. Each failure is raised as a StringException whose message is shown, and
		/// the file is closed on both error paths.
		/// </summary>
		public static void LoadRom(string filename) {
			// Ask returns true when the user does not confirm, and that cancels the load before
			// anything changes.
			if (changes && Ask("load another ROM")) {
				return;
			}
			
			// Move mode is left before the data it works on is replaced. The same switch comes
			// before image loads, saves, exports and undo.
			if (drawMode == DrawingMode.Move) {
				form.ChangeMode(DrawingMode.Pen);
			}
			
			GfxFile[] files = null;
			GraphicsSet set = null;
			GfxPalette[] palettes = new GfxPalette[palettePointers.Length];
			RomFile file = null;
			SnesAddress[] addresses = new SnesAddress[45];
			SnesAddress[] misc_addresses = new SnesAddress[86];
			string[] names = new string[45];
			string[] misc_names = new string[86];
			RomAddress[] locations = new RomAddress[45];
			RomAddress[] misc_locations = new RomAddress[86];
			SnesAddress exgfx2low = null;
			SnesAddress exgfx2high = null;
			bool unexpanded = false;
			
			try {
				try {
					file = new RomFile(filename);
				} catch {
					throw new StringException("This ROM could not be loaded.");
				}
				
				// The file size must be a multiple of 0x8000 plus exactly 512 bytes. Example:
				// 0x80200 bytes leaves remainder 0x200 = 512 and passes; 0x80000 leaves 0 and is
				// refused as unheadered.
				int headerSize = file.Length % 0x8000;
				if (headerSize == 0) {
					throw new StringException("This ROM is unheadered and will not be loaded.");
				} else if (headerSize != 512) {
					throw new StringException("This ROM has an invalid file size and will not be loaded.");
				}
				
				// This Seek takes a plain int, not a converted SnesAddress. A value of 0x42 at
				// this position stops the load.
				file.Seek(0x81BF);
				
				byte checkByte = file.ReadByte();
				if (checkByte == 0x42) {
					throw new StringException("This ROM is locked and will not be loaded.");
				}
				
				// 524800 is 0x80000 plus the 512-byte header. A file no larger than that still
				// loads, but the custom image scan below is skipped.
				if (file.Length <= 524800) {
					unexpanded = true;
					MessageBox.Show("This ROM is unexpanded and can't be saved to.\nSave a level at least once in Lunar Magic.", "Warning!");
				}
				
				// These checks only warn: the load continues whether or not the call byte 0x22 and
				// target 0xBA28 are found. When the call leads somewhere else, the 3-byte value
				// 0x6D bytes past that target is compared with the same address.
				file.Seek((RomAddress)new SnesAddress(true, 0xAA4B, true));
				checkByte = file.ReadByte();
				int target = (int)file.ReadLong();
				if (checkByte != 0x22) {
					MessageBox.Show("JSL to file decompression routine not found.\nProgram may not function correctly.", "Warning!");
				} else if (target != 0xBA28) {
					file.Seek((RomAddress)(new SnesAddress(true, target, true) + 0x006D));
					target = (int)file.ReadLong();
					if (target != 0xBA28) {
						MessageBox.Show("File decompression routine has been moved to an unknown location.\nProgram may not function correctly.", "Warning!");
					}
				}
				
				// Loads graphics files 0x28 to 0x2B through SMW.LoadGfxFile. If any one of them
				// fails, the whole ROM load stops with a message that matches the kind of failure.
				files = new GfxFile[4];
				for (int i = 0; i < 4; i++) {
					try {
						files[i] = SMW.LoadGfxFile(file, 0x28 + i);
					} catch (InvalidCompressedDataException) {
						throw new StringException("Invalid compressed graphics data.");
					} catch (ReadingCompressedDataException) {
						throw new StringException("Error reading compressed graphics data.");
					} catch {
						throw new StringException("An unknown error occurred while loading graphics data.");
					}
				}
				
				// Stays empty for an unexpanded ROM, so no custom names appear and no entry is
				// marked referenced.
				List<ImageData> imgData = new List<ImageData>();
				if (!unexpanded) {
					AhicFinder finder = new AhicFinder(file);
					
					// A hit counts only when the byte at the returned address is 0x00, which is
					// the byte SaveImage writes after its marker. The name string follows, and the
					// file position after reading it becomes the data address. ratsAddress is set
					// 16 bytes before the hit, where DeleteImage later expects the STAR tag.
					RomAddress[] imgAddr = finder.Scan("STRIPE1");
					foreach (RomAddress curImg in imgAddr) {
						file.Seek(curImg);
						checkByte = file.ReadByte();
						if (checkByte == 0) {
							string imageName = file.ReadString();
							SnesAddress dataAddress = new SnesAddress(true, file.Position, false);
							imgData.Add(new ImageData(imageName, new SnesAddress(true, curImg) - 16, dataAddress, false));
						}
					}
				}
				
				file.Seek(0x29200);
				int loc = 0x29200;
				
				// 15 tilesets × 3 images, each a 3-byte pointer at 0x29200 + 3 × index, where
				// index = tileset × 3 + image. locations keeps each pointer's file position so
				// SaveImage can repoint it.
				for (int i = 0; i < 15; i++) {
					for (int j = 0; j < 3; j++) {
						// Example: tileset 4, image 2 gives index 14, whose pointer sits at
						// 0x29200 + 42 = 0x2922A.
						int add = j + (i * 3);
						locations[add] = new RomAddress(loc);
						loc += 3;
						int storedAddress = (int)file.ReadLong();
						addresses[add] = new SnesAddress(true, storedAddress, true);
						string storedName = "(Unknown)";
						bool found = false;
						// A custom image whose data address equals this pointer supplies the name
						// and is marked referenced. The default table is checked only when no
						// custom image matches. The loop does not stop at the first match, so when
						// two custom images share an address, the last one's name is used.
						foreach (ImageData data in imgData) {
							if (data.dataAddress == addresses[add]) {
								data.referenced = true;
								storedName = data.name;
								found = true;
							}
						}
						if (!found) {
							// tilesetImagePointers and tilesetImageNames are parallel arrays, and
							// each entry is compared with the raw 24-bit value read from the
							// table.
							for (int k = 0; k < tilesetImagePointers.Length; k++) {
								if (tilesetImagePointers[k] == storedAddress) {
									storedName = tilesetImageNames[k];
								}
							}
						}
						// The address text comes first, then " - " and the name, or "(Unknown)"
						// when nothing matched.
						names[add] = addresses[add].ToString() + " - " + storedName;
					}
				}
				
				// The misc table at file offset 0x06D0 holds 86 three-byte pointers, one for each
				// entry of constMiscImageNames. That table supplies the default name unless a
				// custom image matches.
				file.Seek(0x06D0);
				loc = 0x06D0;
				
				for (int i = 0; i < misc_addresses.Length; i++) {
					misc_locations[i] = new RomAddress(loc);
					loc += 3;
					int storedAddress = (int)file.ReadLong();
					misc_addresses[i] = new SnesAddress(true, storedAddress, true);
					string storedName = constMiscImageNames[i];
					foreach (ImageData data in imgData) {
						if (data.dataAddress == misc_addresses[i]) {
							data.referenced = true;
							storedName = data.name;
						}
					}
					misc_names[i] = misc_addresses[i].ToString() + " - " + storedName;
				}
				
				set = new GraphicsSet(files);
				
				// Each palette has 32 entries in two rows of 16. In both rows, entries 0 and 1 are
				// fixed to black and white. Entries 2–7 come from consecutive words at pointer 0:
				// the seek happens once, so row 1 continues where row 0 stopped, and twelve words
				// are read from there in all.
				SnesColor black = new SnesColor(0, 0, 0);
				SnesColor white = new SnesColor(0xE8, 0xF0, 0xF8);
				for (int i = 0; i < palettePointers.Length; i++) {
					GfxPalette pal = new GfxPalette(32);
					file.Seek(palettePointers[i][0]);
					for (uint j = 0; j < 0x2; j++) {
						uint row = j << 4;
						pal[row++] = (GfxColor)black;
						pal[row++] = (GfxColor)white;
						for (uint k = 0x2; k <= 0x7; k++) {
							pal[row++] = (GfxColor)(new SnesColor(file.ReadWord()));
						}
					}
					// Entries 8–15 of each row come in blocks of four words from pointers 1–4,
					// with col = 8 + 4k + 16j and pointer index 2j + k + 1. Example: j = 1, k = 0
					// reads pointer 3 into entries 24–27, and j = 0, k = 1 reads pointer 2 into
					// entries 12–15.
					for (int j = 0; j < 2; j++) {
						for (int k = 0; k < 2; k++) {
							file.Seek(palettePointers[i][(j << 1) + k + 1]);
							uint col = (uint)(8 + (k << 2) + (j << 4));
							pal[col++] = (GfxColor)(new SnesColor(file.ReadWord()));
							pal[col++] = (GfxColor)(new SnesColor(file.ReadWord()));
							pal[col++] = (GfxColor)(new SnesColor(file.ReadWord()));
							pal[col]   = (GfxColor)(new SnesColor(file.ReadWord()));
						}
					}
					palettes[i] = pal;
				}
				
				// The state is committed only here, after every read has succeeded. imageLoaded is
				// cleared, so rendering and status code stop using romMap until an image from this
				// ROM is loaded.
				romGraphics   = set;
				romName       = filename;
				romPalettes   = palettes;
				UpdatePalette();
				imageNames    = names;
				imagePointers = addresses;
				miscImagePointers = misc_addresses;
				miscImageNames = misc_names;
				customImages = imgData;
				imagePointerLocations = locations;
				miscImagePointerLocations = misc_locations;
				exgfxLow      = exgfx2low;
				exgfxHigh     = exgfx2high;
				
				file.Close();
				file = null;
				romLoaded = true;
				imageLoaded = false;
				changes = false;
				
				form.DrawField(null);
				
				form.CloseTileSelector();
				
				UpdatePalette();
				form.ImageName("");
				form.toolStripText("ROM loaded.");
				return;
			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
				if (file != null) file.Close();
			} catch {
				MessageBox.Show("An unknown error occured.", "Error!");
				if (file != null) file.Close();
			}
			form.toolStripText("Failed to load ROM.");
		}
		
		/// <summary>
		/// Opens a separate file of raw stripe data and reads it from offset 0.
		/// </summary>
		public static bool LoadImage(string filename) {
			return LoadImage(filename, new SnesAddress(false, 0, true), ImageType.ImportedImage, 0);
		}
		
		/// <summary>
		/// Loads from the current ROM at any address with no pointer, so imagePointer is cleared
		/// and repointing is not offered afterwards.
		/// </summary>
		public static bool LoadImage(SnesAddress address) {
			return LoadImage(romName, address, ImageType.UnpointedImage, 0);
		}
		
		/// <summary>
		/// Looks the address up in the table that LoadRom read; id must lie within it (45 tileset
		/// entries, 86 misc entries). Any other type returns false without loading.
		/// </summary>
		public static bool LoadImage(ImageType type, uint id) {
			SnesAddress address;
			
			switch (type) {
			case ImageType.TilesetImage:
				address = imagePointers[id];
				break;
			case ImageType.MiscImage:
				address = miscImagePointers[id];
				break;
			default:
				return false;
			}
			
			return LoadImage(romName, address, type, id);
		}
		
		/// <summary>
		/// Returns true both on success and when the user chooses to keep unsaved changes. It
		/// returns false only after a load error has been shown. ROM addresses are masked to 23
		/// bits and must lie in a bank below 0x7E, at offset 0x8000 or higher within the bank.
		/// Example: 0x05A221 passes, 0x7E2000 fails on the bank, and 0x054000 fails on the offset.
		/// </summary>
		private static bool LoadImage(string filename, SnesAddress address, ImageType type, uint id) {
			if (Ask("load another image")) {
				return true;
			} else {
				if (drawMode == DrawingMode.Move) {
					form.ChangeMode(DrawingMode.Pen);
				}
				
				RomFile file = null;
				
				try {
					// Imported files are read at offset 0 as they are. Only ROM images are
					// range-checked and, once loaded, change imageType/imageId.
					if (type != ImageType.ImportedImage) {
						address.snesAddress &= 0x007FFFFF;
						if (address.snesAddress >> 16 >= 0x7E || (address.snesAddress & 0xFFFF) < 0x8000) {
							throw new StringException("The stripe image is not stored in the ROM and can't be loaded.");
						}
					}
					
					try {
						file = new RomFile(filename);
					} catch {
						throw new StringException("This file could not be loaded.");
					}
					
					Tilemap map = null;
					StripeImage img;
					
					try {
						img = new StripeImage(file, (RomAddress)address);
						// Only layer 3 stripes are kept. The counts of layer 1, layer 2 and
						// unknown stripes are listed in one warning as discarded.
						if (img.Layer3 > 0) {
							bool unsupported = false;
							string unsupportedstr = "";
							
							if (img.Layer1 > 0) {
								unsupported = true;
								unsupportedstr += img.Layer1 + " layer 1 stripe" + (img.Layer1 > 1 ? "s\n" : "\n");
							}
							if (img.Layer2 > 0) {
								unsupported = true;
								unsupportedstr += img.Layer2 + " layer 2 stripe" + (img.Layer2 > 1 ? "s\n" : "\n");
							}
							if (img.LayerX > 0) {
								unsupported = true;
								unsupportedstr += img.LayerX + " unknown stripe" + (img.LayerX > 1 ? "s\n" : "\n");
							}
							if (unsupported) {
								MessageBox.Show("The stripe image contains unsupported data which has been discarded:\n" + unsupportedstr + "The unsupported data will not be shown or saved.", "Warning!");
							}
							
							if (img.TileError) {
								MessageBox.Show("The stripe image contains invalid tiles.\nSuch tiles would show up as garbage in a regular SMW ROM.\nThe tiles have been converted to valid but incorrect tiles.", "Warning!");
							}
							map = img.ToTilemap();
						} else {
							// An image with no stripes of any kind is accepted only when its
							// address lies in bank 0x10 or higher.
							bool ok = false;
							if (img.Layer1 == 0 && img.Layer2 == 0 && img.LayerX == 0 && address.snesAddress >> 16 >= 0x10) {
								ok = true;
								map = img.ToTilemap();
							}
							if (!ok) {
								throw new StringException("No layer 3 data was found in the stripe image.\nThe image will not be loaded.");
							}
						}
					} catch (StringException) {
						throw;
					} catch {
						throw new StringException("An unknown error occurred while loading stripe image data.\nThe image will not be loaded.");
					}
					// The image is committed from here on. For imported files, imageType and
					// imageId keep the values of the last ROM image.
					romMap = map;
					if (type != ImageType.ImportedImage) {
						imageType = type;
						imageId = id;
					}
					
					file.Close();
					file = null;
					
					// Tileset ids split into set and image number: id 14 gives "Tileset 4 - Image
					// 2". An imported image matches no case, so imagePointer and pointedImageName
					// keep their earlier values unless the custom image check below matches.
					switch (type) {
					case ImageType.TilesetImage:
						imagePointer = imagePointerLocations[id];
						uint set = id / 3;
						uint num = id % 3;
						pointedImageName = "Tileset " + set + " - Image " + num;
						break;
					case ImageType.MiscImage:
						imagePointer = miscImagePointerLocations[id];
						pointedImageName = constMiscImageNames[id];
						break;
					case ImageType.UnpointedImage:
						imagePointer = null;
						pointedImageName = "";
						break;
					}
					
					// A custom image whose data address is the loaded address replaces the default
					// name.
					foreach (ImageData dat in customImages) {
						if ((RomAddress)dat.dataAddress == address.Address) {
							pointedImageName = dat.name;
							break;
						}
					}
					
					form.ImageName(pointedImageName);
					
					// A new image starts with empty undo and redo stacks and no unsaved changes.
					// The tile selector opens only for the first image loaded after a ROM load.
					ClearUndo();
					changes = false;
					
					if (!imageLoaded) {
						imageLoaded = true;
						form.OpenTileSelector();
					}
					UpdatePicker();
					// With debugStripes on, the stripe layout drawn from img is shown instead of
					// the tiles. fieldBmp is rebuilt either way.
					if (debugStripes) {
						RenderField(img);
					} else {
						RenderField();
					}
					form.toolStripText("Image loaded.");
					
					return true;
				} catch (StringException se) {
					MessageBox.Show(se.Message, "Error!");
					if (file != null) file.Close();
				} catch {
					MessageBox.Show("An unknown error occured.", "Error!");
					if (file != null) file.Close();
				}
				form.toolStripText("Failed to load image.");
				return false;
			}
		}
		
		public static void RenderField() {
			RenderField(null);
		}
		
		/// <summary>
		/// Rebuilds fieldBmp from romMap first, so PlaceTile's single-tile updates start from a
		/// complete picture. Does nothing before an image is loaded, and any drawing error is
		/// rethrown to the caller as a StringException.
		/// </summary>
		private static void RenderField(StripeImage img) {
			if (imageLoaded) {
				try {
					fieldBmp = RenderFieldImg();
					if (img != null) {
						UnsafeBitmap debug = new UnsafeBitmap(0x200, 0x200);
						debug.LockBitmap();
						img.RenderStripes(debug);
						debug.UnlockBitmap();
						form.DrawField(debug);
					} else {
						form.DrawField(fieldBmp);
					}
				} catch {
					throw new StringException("An unknown error occurred while drawing.");
				}
			}
		}

		/// <summary>
		/// Allocates a new 512×512 bitmap, which fits the 64×64 map at 8 pixels per tile, draws the
		/// whole map with the current palette, and also stores the bitmap in fieldBmp.
		/// </summary>
		public static UnsafeBitmap RenderFieldImg() {
			fieldBmp = new UnsafeBitmap(0x200, 0x200);
			fieldBmp.LockBitmap();
			romMap.Draw(fieldBmp, bgColor, romGraphics, romPalettes[currentPalette], priority, showNull);
			fieldBmp.UnlockBitmap();
			return fieldBmp;
		}
		
		/// <summary>
		/// Returns false and leaves the program running when the user keeps unsaved changes.
		/// Otherwise it sets closing, writes the settings and exits.
		/// </summary>
		public static bool Quit() {
			if (Ask("quit")) {
				return false;
			} else {
				closing = true;
				settings.Save(settingsFile);
				Application.Exit();
				return true;
			}
		}
		
		/// <summary>
		/// True means stop. Returns false at once when there are no changes, and true when the user
		/// answers anything other than Yes.
		/// </summary>
		private static bool Ask(string wantTo) {
			if (!changes) {
				return false;
			}
			return (MessageBox.Show("There are unsaved changes.\nDo you really want to " + wantTo + "?", "Unsaved changes", MessageBoxButtons.YesNo) != DialogResult.Yes);
		}
		
		/// <summary>
		/// Uses the same inverted sense as Ask: true means the user did not answer Yes, and the
		/// callers cancel on true.
		/// </summary>
		private static bool Confirm(string wantTo) {
			return (MessageBox.Show(wantTo, "Confirm", MessageBoxButtons.YesNo) != DialogResult.Yes);
		}
		
		/// <summary>
		/// Redraws both the 512-tile sheet and the brush preview. A failure in either is reported
		/// as one StringException.
		/// </summary>
		public static void UpdatePicker() {
			try {
				UpdatePickerTiles();
				UpdatePickerTile();
			} catch {
				throw new StringException("Failed to draw Tile Selector graphics.");
			}
		}
		
		/// <summary>
		/// Draws tiles 0x000–0x1FF as two 16×16 pages of 8×8 tiles, side by side in a 256×128
		/// bitmap, all in the brush palette. Tile k | j&lt;&lt;4 | i&lt;&lt;8 goes to x = 8k +
		/// 128i, y = 8j. Example: tile 0x123 has i = 1, j = 2, k = 3 and lands at (152, 16).
		/// </summary>
		public static void UpdatePickerTiles() {
			UnsafeBitmap back = new UnsafeBitmap(0x100, 0x80);
			back.LockBitmap();
			
			for (int i = 0; i < 0x2; i++) {
				for (int j = 0; j < 0x10; j++) {
					for (int k = 0; k < 0x10; k++) {
						romGraphics.Draw(back, bgColor, (uint)(k | (j << 4) | (i << 8)), (uint)((k << 3) | (i << 7)), (uint)(j << 3), romPalettes[currentPalette], drawPalette, false, false);
					}
				}
			}
			
			back.UnlockBitmap();
			form.DrawTiles(back);
		}
		
		/// <summary>
		/// Shows the brush in a 16×16 preview through DrawDouble, using its palette and flips. An
		/// empty brush is shown as 8×8 cells of 2×2 pixels: white where the column is even and the
		/// row is a multiple of 4, or where the column is odd and the row is 2 mod 4, and bgColor
		/// elsewhere.
		/// </summary>
		public static void UpdatePickerTile() {
			UnsafeBitmap back = new UnsafeBitmap(0x10, 0x10);
			back.LockBitmap();
			
			if (!drawEmpty) {
				romGraphics.DrawDouble(back, bgColor, drawTile, 0, 0, romPalettes[currentPalette], drawPalette, drawFlipX, drawFlipY);
			} else {
				Color col1 = bgColor;
				Color col2 = new Color(0xFF, 0xFF, 0xFF);
				for (uint i = 0; i < 0x8; i++) {
					for (uint j = 0; j < 0x8; j++) {
						Color temp = col1;
						if ((j & 1u) == 0 && (i & 3u) == 0 || (j & 1u) == 1 && (i & 3u) == 2) {
							temp = col2;
						}
						uint x = j << 1;
						uint y = i << 1;
						back[x, y] = temp;
						back[x + 1, y] = temp;
						back[x, y + 1] = temp;
						back[x + 1, y + 1] = temp;
					}
				}
			}
			
			back.UnlockBitmap();
			form.DrawTile(back);
		}
		
		/// <summary>
		/// Shows the current palette as two rows of 16 swatches, each 16×16 pixels, in a 256×32
		/// bitmap. Colour (row i, index j) fills from x = 16j, y = 16i.
		/// </summary>
		public static void UpdatePalette() {
			UnsafeBitmap back = new UnsafeBitmap(0x100, 0x20);
			back.LockBitmap();
			
			for (uint i = 0; i < 2; i++) {
				for (uint j = 0; j < 16; j++) {
					GfxColor col = romPalettes[currentPalette][i, j, Bpp.Bpp4];
					uint x = j << 4;
					uint y = i << 4;
					
					for (uint k = 0; k < 0x10; k++) {
						for (uint l = 0; l < 0x10; l++) {
							back[l | x, k | y] = col;
						}
					}
				}
			}
			
			back.UnlockBitmap();
			form.DrawPalette(back);
		}
		
		/// <summary>
		/// Writes one tile and redraws only that tile onto fieldBmp, which must already hold a full
		/// render from RenderField. No undo snapshot is taken here, so SaveUndo has to be called
		/// before the change for it to be undoable. Errors are shown, not thrown.
		/// </summary>
		public static void PlaceTile(uint x, uint y) {
			try {
				ushort newTile = draw;
				if (drawEmpty) {
					newTile = 0xFFFF;
				}
				romMap[x, y] = newTile;
				changes = true;
				fieldBmp.LockBitmap();
				romMap.DrawTile(fieldBmp, bgColor, x, y, romGraphics, romPalettes[currentPalette], priority, showNull);
				fieldBmp.UnlockBitmap();
				form.DrawField(fieldBmp);
			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
			} catch {
				MessageBox.Show("An unknown error occurred while drawing.", "Error!");
			}
		}
		
		/// <summary>
		/// Eyedropper: copies a map tile into the brush through the draw setter, or sets drawEmpty
		/// for 0xFFFF and leaves the other brush fields unchanged. drawEmpty is cleared first so
		/// that picking a real tile turns it off.
		/// </summary>
		public static void TakeTile(uint x, uint y) {
			try {
				ushort tile = romMap[x, y];
				drawEmpty = false;
				if (tile != 0xFFFF) {
					draw = tile;
				} else {
					drawEmpty = true;
				}
				UpdatePicker();
			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
			} catch {
				MessageBox.Show("An unknown error occurred.", "Error!");
			}
		}
		
		/// <summary>
		/// Four-way flood fill from (px, py) over the 64×64 map that replaces every connected tile
		/// equal to the start tile. Each cell is overwritten when it is queued, so no cell is
		/// queued twice. The early return when the new and old tiles are equal is needed: otherwise
		/// the filled cells would still match oldTile and the queue would never empty.
		/// </summary>
		public static void FillTile(int px, int py) {
			try {
				ushort newTile = draw;
				if (drawEmpty) {
					newTile = 0xFFFF;
				}
				ushort oldTile = romMap[(uint)px, (uint)py];
				if (newTile == oldTile) {
					return;
				}
				romMap[(uint)px, (uint)py] = newTile;
				Queue<Coordinate> tiles = new Queue<Coordinate>();
				tiles.Enqueue(new Coordinate(px, py));
				while (tiles.Count > 0) {
					Coordinate t = tiles.Dequeue();
					int[] xarr = {0, 0, -1, 1};
					int[] yarr = {-1, 1, 0, 0};
					for (int i = 0; i < 4; i++) {
						int x = t.x + xarr[i];
						int y = t.y + yarr[i];
						// Neighbours outside 0–63 are skipped before romMap is indexed.
						if (x >= 0 && y >= 0 && x < 64 && y < 64 && romMap[(uint)x, (uint)y] == oldTile) {
							romMap[(uint)x, (uint)y] = newTile;
							tiles.Enqueue(new Coordinate(x, y));
						}
					}
				}
				changes = true;
				RenderField();
				form.DrawField(fieldBmp);
			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
			} catch {
				MessageBox.Show("An unknown error occurred while drawing.", "Error!");
			}
		}
		
		/// <summary>
		/// pal indexes romPalettes, which has one entry per palettePointers entry. With no ROM
		/// loaded, only the index is stored and nothing is redrawn.
		/// </summary>
		public static void Palette(int pal) {
			currentPalette = pal;
			if (romLoaded) {
				UpdatePicker();
				UpdatePalette();
				RenderField();
			}
		}
		
		/// <summary>
		/// col indexes bgColors, and BgColorData's implicit conversion turns the chosen entry into
		/// a GfxColor.
		/// </summary>
		public static void Bg(int col) {
			bgColor = bgColors[col];
			if (imageLoaded) {
				UpdatePicker();
				RenderField();
			}
		}
		
		/// <summary>
		/// Writes only the compressed stripe data to a new file, with no tag or name; this is the
		/// format LoadImage(string) reads from offset 0. It also clears the unsaved-changes flag.
		/// </summary>
		public static void ExportImage(string filename) {
			RomFile file = null;
			
			try {
				if (drawMode == DrawingMode.Move) {
					form.ChangeMode(DrawingMode.Select);
				}

				RomData data = Compress();
				
				file = RomFile.Create(filename);
				file.WriteRomData(data);
				file.Close();
				file = null;
				changes = false;
				form.toolStripText("Image exported.");
				return;
			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
				if (file != null) file.Close();
			} catch {
				MessageBox.Show("An unknown error occurred while saving the image.", "Error!");
				if (file != null) file.Close();
			}
			
			form.toolStripText("Image exporting failed.");
		}
		
		/// <summary>
		/// A tileset or misc image load sets imagePointer, and an unpointed load clears it.
		/// </summary>
		public static bool RepointPossible() {
			return imagePointer != null;
		}
		
		/// <summary>
		/// Steps run in this order: check the name, check the status bar area, compress, find free
		/// space, write tag, marker, name and data, repoint if asked, then update the in-memory
		/// tables and the custom image list. Any failure is shown, the file is closed on the error
		/// paths, and false is returned.
		/// </summary>
		public static bool SaveImage(string filename, string imageName, bool repoint) {
			RomFile file = null;
			
			try {
				if (imageName == "") {
					throw new StringException("Please name the image before saving.");
				} else if (!ValidImageName(imageName)) {
					throw new StringException("The image name contains unsupported characters.\nUnicode characters 0x20-0xFF are supported, which includes the English alphabet,\nnumbers,the most common symbols as well as some basic international letters and symbols.");
				}
				
				// The top 32×5 tiles of the map count as the status bar area. Any non-empty tile
				// there asks for confirmation before saving.
				if (statusBarWarning) {
					bool warn = false;
					for (uint x = 0; x < 32; x++) {
						for (uint y = 0; y < 5; y++) {
							if (romMap[x, y] != 0xFFFF) {
								warn = true;
								break;
							}
						}
						if (warn) {
							break;
						}
					}
					if (warn && Confirm("Parts of the status bar are overwritten.\nDo you want to save?")) {
						form.toolStripText("Image saving cancelled.");
						return false;
					}
				}
				
				if (drawMode == DrawingMode.Move) {
					form.ChangeMode(DrawingMode.Select);
				}

				RomData data = Compress();

				// Counts the bytes that follow the RATS header: 8 for "@STRIPE1", one 0x00, the
				// name, one byte after the name, and the data.
				uint ratsLength    = (uint)(data.Length + 10 + imageName.Length);
				// pointerOffset is the distance from the free-space address to the first byte of
				// stripe data. Example: the name "Title" (5 characters) gives ratsLength = data
				// length + 15 and pointerOffset = 23.
				uint pointerOffset = (uint)(18 + imageName.Length);
				
				SnesAddress imgPointer;
				
				try {
					file = new RomFile(filename);
					FreeSpace free = new FreeSpace(file);
					// Find is asked for ratsLength bytes, and WriteRats starts writing at the
					// address it returns.
					imgPointer = new SnesAddress(true, free.Find(ratsLength));
				} catch (UnexpandedRomException) {
					throw new StringException("The ROM hasn't been expanded and can't be saved to.\nSave a level at least once in Lunar Magic.");
				} catch {
					throw new StringException("An unknown error occurred while finding free space.");
				}
				
				file.Seek((RomAddress)imgPointer);
				
				try {
					SMW.WriteRats(file, ratsLength);
				} catch (TooBigForRatsException) {
					throw new StringException("The stripe image is too big to fit in a RATS tag.\nThe image cannot be safely saved.\nHow the heck did you manage that anyway?");
				}

				file.WriteString("@STRIPE1");
				file.WriteByte(0x00);
				file.WriteString(imageName, true);
				file.WriteRomData(data);
			
				SnesAddress imgData = imgPointer + (int)pointerOffset;
				
				// The pointer is written as three bytes, low byte first. Example: data at 0x1A8123
				// writes 23 81 1A at imagePointer.
				if (repoint && RepointPossible()) {
					file.Seek(imagePointer);
					int full = imgData.snesAddress;
					file.WriteByte((byte) full);
					file.WriteByte((byte) (full >> 8));
					file.WriteByte((byte) (full >> 16));
				}
				
				file.Close();
				file = null;
				changes = false;
				form.ImageName(imageName);
				form.toolStripText("Image saved.");
				
				// Updates the cached list text so the menus show the new address and name without
				// reloading the ROM.
				if (repoint && RepointPossible()) {
					switch (imageType) {
					case ImageType.TilesetImage:
						imagePointers[imageId] = imgData;
						imageNames[imageId] = imgData.ToString() + " - " + imageName;
						break;
					case ImageType.MiscImage:
						miscImagePointers[imageId] = imgData;
						miscImageNames[imageId] = imgData.ToString() + " - " + imageName;
						break;
					}
				}
				
				// Adds the new image, then recomputes referenced for every custom image from both
				// pointer tables. An image whose pointer was just replaced is therefore no longer
				// marked referenced.
				customImages.Add(new ImageData(imageName, imgPointer, imgData, false));
				foreach (ImageData ent in customImages) {
					ent.referenced = false;
				}
				foreach (SnesAddress add in imagePointers) {
					foreach (ImageData ent in customImages) {
						if (ent.dataAddress == add) {
							ent.referenced = true;
						}
					}
				}
				foreach (SnesAddress add in miscImagePointers) {
					foreach (ImageData ent in customImages) {
						if (ent.dataAddress == add) {
							ent.referenced = true;
						}
					}
				}
				
				if (debug) {
					MessageBox.Show("Image saved to " + imgPointer + ".\nStripe data starts at " + imgData + ".", "DEBUG");
				}
				
				return true;

			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
				if (file != null) file.Close();
			} catch {
				MessageBox.Show("An unknown error occurred while saving the image.", "Error!");
				if (file != null) file.Close();
			}
			form.toolStripText("Image saving failed.");
			return false;
		}

		/// <summary>
		/// Builds a StripeImage from the current romMap and returns its ROM encoding. Any failure
		/// is reported as a StringException.
		/// </summary>
		private static RomData Compress() {
			try {
				StripeImage img = new StripeImage(romMap);
				return img.ToRomData();
			} catch {
				throw new StringException("An unknown error occurred while compressing the image.");
			}
		}

		/// <summary>
		/// Accepts only characters from 0x20 to 0xFF. An empty name passes here, but SaveImage
		/// rejects it before calling this.
		/// </summary>
		private static bool ValidImageName(string name) {
			foreach (char c in name) {
				if (c > 0xFF || c < 0x20) {
					return false;
				}
			}
			return true;
		}
		
		/// <summary>
		/// Sets or clears bit 0x2000 on every non-empty tile of a new map, after a confirmation in
		/// which true from Confirm cancels. 0xFFFF is kept as it is, because clearing that bit
		/// would turn it into 0xDFFF, a real tile. Example: 0x0105 with high priority becomes
		/// 0x2105. No undo snapshot is taken here.
		/// </summary>
		public static void ChangePriority(bool pr) {
			string strpr = (pr ? "high" : "low");
			if (Confirm("Do you want to give all tiles " + strpr + " priority?")) {
				return;
			}
			
			ushort pri = (ushort)(pr ? 0x2000 : 0);
			Tilemap newMap = new Tilemap(64, 64);
			
			for (uint y = 0; y < 64; y++) {
				for (uint x = 0; x < 64; x++) {
					if (romMap[x, y] != 0xFFFF) {
						newMap[x, y] = (ushort)(romMap[x, y] & ~0x2000 | pri);
					} else {
						newMap[x, y] = 0xFFFF;
					}
				}
			}
			
			romMap = newMap;
			changes = true;
			RenderField();
		}
		
		#region Undoing
		/// <summary>
		/// Enables the undo and redo menu items according to whether each stack holds anything.
		/// </summary>
		private static void UpdateUndoMenus() {
			form.UndoStatus(!undoStack.Empty(), !redoStack.Empty());
		}
		
		/// <summary>
		/// Call this before changing romMap in place. The snapshot does not share the live map, so
		/// later edits to romMap do not reach it.
		/// </summary>
		public static void SaveUndo() {
			// Saving an undo step clears the redo stack
			redoStack = new LimitedStack<Tilemap>(undoSize);
			// Save a copy of the data
			undoStack.Push(romMap.Clone());
			UpdateUndoMenus();
		}
		
		/// <summary>
		/// Moves the current map object onto the redo stack without cloning it. This is enough
		/// because romMap is then replaced by the restored snapshot and not edited further.
		/// </summary>
		public static void Undo() {
			if (undoStack.Empty()) {
				return;
			}
			if (drawMode == DrawingMode.Move) {
				form.ChangeMode(DrawingMode.Select);
			}
			
			redoStack.Push(romMap);
			romMap = undoStack.Pull();
			RenderField();
			UpdateUndoMenus();
		}
		
		/// <summary>
		/// Mirror of Undo: the current map goes onto the undo stack and the most recent redo
		/// snapshot becomes romMap.
		/// </summary>
		public static void Redo() {
			if (redoStack.Empty()) {
				return;
			}

			undoStack.Push(romMap);
			romMap = redoStack.Pull();
			RenderField();
			UpdateUndoMenus();
		}
		
		/// <summary>
		/// Replaces both stacks with new ones rather than emptying them. It runs at start-up and
		/// after each image load.
		/// </summary>
		public static void ClearUndo() {
			undoStack = new LimitedStack<Tilemap>(undoSize);
			redoStack = new LimitedStack<Tilemap>(undoSize);
			UpdateUndoMenus();
		}
		#endregion
		
		/// <summary>
		/// Zeroes the stored image in the ROM and removes it from customImages, which i indexes.
		/// The four bytes at ratsAddress must spell STAR, and the word after them plus 9 gives the
		/// number of bytes zeroed from the tag onward. Example: a stored word of 0x0123 clears
		/// 0x012C bytes. Failures are thrown as StringException for the caller to show.
		/// </summary>
		public static bool DeleteImage(int i) {
			ImageData dat = customImages[i];
			RomFile file;
			RomAddress rats = dat.ratsAddress;
			try {
				file = new RomFile(romName);
				file.Seek(rats);
			} catch {
				throw new StringException("Could not open ROM.\nThe image could not be deleted.");
			}
			byte[] header;
			int length;
			try {
				header = file.ReadByteArray(4);
				length = file.ReadWord() + 9;
			} catch {
				file.Close();
				throw new StringException("Could not read from ROM.\nThe image could not be deleted.");
			}
			bool ok = true;
			if (header[0] != 'S' || header[1] != 'T' || header[2] != 'A' || header[3] != 'R') {
				ok = false;
			}
			if (!ok) {
				file.Close();
				throw new StringException("Internal image pointer does not point at a RAT tag.\nThe image could not be deleted.");
			}
			try {
				byte[] data = new byte[length];
				file.Seek(rats);
				file.WriteByteArray(data);
			} catch {
				file.Close();
				throw new StringException("Could not write to ROM.\nThe image could not be deleted.");
			}
			file.Close();
			
			customImages.RemoveAt(i);
			
			return true;
		}
		
		/// <summary>
		/// Formats the cursor position and the tile under it for the status bar. Coordinates below
		/// 10 get two leading spaces. The tile is shown as four hex digits, so 0x2105 appears as
		/// "2105", or as "Null  " when the tile is unset or no image is loaded.
		/// </summary>
		public static void UpdateStatusData(uint x, uint y) {
			ushort tile = 0xFFFF;
			if (imageLoaded) {
				tile = romMap[x, y];
			}
			string strtile = "Null  ";
			if (tile != 0xFFFF) {
				strtile = tile.ToString("X4");
			}
			form.toolStripDataText("X: " + (x < 10 ? "  " : "") + x + " Y: " + (y < 10 ? "  " : "") + y, "Tile: " + strtile);
		}
		
		/// <summary>
		/// Draws a separate Tilemap into a bitmap the caller supplies, using the same colours,
		/// palette and flags as the main field.
		/// </summary>
		public static void RenderTilemap(UnsafeBitmap bs, Tilemap selectionMap) {
			try {
				bs.LockBitmap();
				selectionMap.Draw(bs, bgColor, romGraphics, romPalettes[currentPalette], priority, showNull);
				bs.UnlockBitmap();
			} catch {
				throw new StringException("An unknown error occurred while drawing.");
			}
		}
		#endregion
		
		#region Classes
		/// <summary>
		/// One stripe image found by the ROM scan or written by SaveImage. It holds the name, the
		/// address of its tag (used by DeleteImage), the address of its stripe data (compared with
		/// pointer table entries), and whether any table entry points at it.
		/// </summary>
		public class ImageData
		{
			public string name;
			public SnesAddress ratsAddress;
			public SnesAddress dataAddress;
			public bool referenced;
			
			public ImageData(string n, SnesAddress ra, SnesAddress da, bool r) {
				name = n;
				ratsAddress = ra;
				dataAddress = da;
				referenced = r;
			}
		}
		
		/// <summary>
		/// Five ROM offsets for one palette set. Index 0 holds the twelve words for entries 2–7 of
		/// both rows, and indexes 1–4 hold four words each for entries 8–15, in the order LoadRom
		/// reads them.
		/// </summary>
		public class PaletteData
		{
			public string Name;
			private int[] ptrs;
            public int this[int i] {
                get {
					return ptrs[i];
				}
            }
			
			public PaletteData(string n, int p1, int p2, int p3, int p4, int p5) {
				Name = n;
				ptrs = new int[]{p1, p2, p3, p4, p5};
			}
		}
		
		/// <summary>
		/// A named background colour. The implicit conversion lets bgColors entries be assigned
		/// directly to GfxColor fields.
		/// </summary>
		public class BgColorData
		{
			public string Name;
			protected GfxColor col;
			public static implicit operator GfxColor(BgColorData b) {
				return b.col;
			}
			
			public BgColorData(string n, byte p1, byte p2, byte p3) {
				Name = n;
				col = new GfxColor(p1, p2, p3);
			}
		}
		
		/// <summary>
		/// Grid cell queued by FillTile. It uses signed ints so neighbours at −1 can be computed
		/// before the bounds check.
		/// </summary>
		private struct Coordinate {
			public int x;
			public int y;
			
			public Coordinate(int x, int y) {
				this.x = x;
				this.y = y;
			}
		}
		#endregion
		
		#region Enums
		/// <summary>
		/// Move is switched off before loads, saves, exports and undo.
		/// </summary>
		public enum DrawingMode {
			Pen,
			Bucket,
			Select,
			Move
		}
		
		/// <summary>
		/// Records where the current image came from: a tileset or misc pointer table entry
		/// (indexed by imageId), a ROM address with no pointer, or a separate file.
		/// </summary>
		public enum ImageType {
			TilesetImage,
			MiscImage,
			UnpointedImage,
			ImportedImage
		}
		#endregion
		#region Data Lists
		///<summary>Locations in the ROM of the pointers to the tileset images and the miscellaneous images</summary>  
		public static RomAddress[] imagePointerLocations = null;
		/// <summary>
		/// Parallel to miscImagePointers: the file position of each 3-byte misc pointer, which
		/// SaveImage uses to repoint.
		/// </summary>
		public static RomAddress[] miscImagePointerLocations = null;

		///<summary>List of all the addresses of the miscellaneous images that can be loaded from ROM</summary>  
		public static SnesAddress[] miscImagePointers = null;

		///<summary>Names of the miscellaneous images used by the ROM, and their addresses</summary>  
		public static string[] miscImageNames = null;

		///<summary>Default names of the miscellaneous images</summary>  
		public static string[] constMiscImageNames = new string[] {
			/* 00 */ "Nothing / Dynamic VRAM upload",
			/* 01 */ "Title screen",
			/* 02 */ "Overworld border",
			/* 03 */ "Remove text box",
			/* 04 */ "Continue? menu",
			/* 05 */ "Cinema BG: Cookie Mountain",
			/* 06 */ "1 or 2 Players? menu",
			/* 07 */ "Overworld scroll arrows",
			/* 08 */ "Remove overworld scroll arrows",
			/* 09 */ "Remove various menus",
			/* 0A */ "Save? menu",
			
			/* 0B */ "Cinema 1, Line 8: (Blank)" ,
			/* 0C */ "Cinema 1, Line 7: travel to Donut Land." ,
			/* 0D */ "Cinema 1, Line 6: Together, they now" ,
			/* 0E */ "Cinema 1, Line 5: still trapped in an egg." ,
			/* 0F */ "Cinema 1, Line 4: Yoshi's friend who is" ,
			/* 10 */ "Cinema 1, Line 3: castle #1 and rescued" ,
			/* 11 */ "Cinema 1, Line 2: demented Iggy Koopa in" ,
			/* 12 */ "Cinema 1, Line 1: Mario has defeated the" ,
			
			/* 13 */ "Cinema 2, Line 8: Princess Toadstool?" ,
			/* 14 */ "Cinema 2, Line 7: What will become of" ,
			/* 15 */ "Cinema 2, Line 6: Mario in this new world?" ,
			/* 16 */ "Cinema 2, Line 5: Dome. What traps await" ,
			/* 17 */ "Cinema 2, Line 4: the underground Vanilla" ,
			/* 18 */ "Cinema 2, Line 3: memory. The next area is" ,
			/* 19 */ "Cinema 2, Line 2: castle #2 is now just a" ,
			/* 1A */ "Cinema 2, Line 1: Morton Koopa Jr. of" ,
			
			/* 1B */ "Cinema 3, Line 8: (Blank)" ,
			/* 1C */ "Cinema 3, Line 7: Green Switches yet?" ,
			/* 1D */ "Cinema 3, Line 6: you found the Red and" ,
			/* 1E */ "Cinema 3, Line 5: more difficult. Have" ,
			/* 1F */ "Cinema 3, Line 4: starting to get much" ,
			/* 20 */ "Cinema 3, Line 3: #3. Mario's quest is" ,
			/* 21 */ "Cinema 3, Line 2: Lemmy Koopa of castle" ,
			/* 22 */ "Cinema 3, Line 1: Mario has triumphed over" ,
			
			/* 23 */ "Cinema 4, Line 8: this perplexing forest." ,
			/* 24 */ "Cinema 4, Line 7: to solve the puzzle of" ,
			/* 25 */ "Cinema 4, Line 6: Mario must use his brain" ,
			/* 26 */ "Cinema 4, Line 5: Illusion lies ahead." ,
			/* 27 */ "Cinema 4, Line 4: are over. The Forest of" ,
			/* 28 */ "Cinema 4, Line 3: symphonies in castle #4" ,
			/* 29 */ "Cinema 4, Line 2: of composing Koopa" ,
			/* 2A */ "Cinema 4, Line 1: Ludwig von Koopa's days" ,
			
			/* 2B */ "Cinema 5, Line 8: (Blank)" ,
			/* 2C */ "Cinema 5, Line 7: tasty) Chocolate Island!" ,
			/* 2D */ "Cinema 5, Line 6: the dangerous (but" ,
			/* 2E */ "Cinema 5, Line 5: castle #5. Onward  to" ,
			/* 2F */ "Cinema 5, Line 4: end to Roy Koopa of" ,
			/* 30 */ "Cinema 5, Line 3: Illusion and has put an" ,
			/* 31 */ "Cinema 5, Line 2: through the Forest of" ,
			/* 32 */ "Cinema 5, Line 1: Mario found his way" ,
			
			/* 33 */ "Cinema 6, Line 8: to the Valley of Bowser." ,
			/* 34 */ "Cinema 6, Line 7: appears to be a gateway" ,
			/* 35 */ "Cinema 6, Line 6: is a sunken ship that" ,
			/* 36 */ "Cinema 6, Line 5: now before him. There" ,
			/* 37 */ "Cinema 6, Line 4: the challenge that is" ,
			/* 38 */ "Cinema 6, Line 3: song. Mario must meet" ,
			/* 39 */ "Cinema 6, Line 2: #6 has sung her last" ,
			/* 3A */ "Cinema 6, Line 1: Wendy O. Koopa in castle" ,
			
			/* 3B */ "Cinema 7, Line 8: Dinosaur Land?" ,
			/* 3C */ "Cinema 7, Line 7: restore peace to" ,
			/* 3D */ "Cinema 7, Line 6: Can Mario rescue her and" ,
			/* 3E */ "Cinema 7, Line 5: Toadstool is being held." ,
			/* 3F */ "Cinema 7, Line 4: Castle where Princess" ,
			/* 40 */ "Cinema 7, Line 3: that is left is Bowser's" ,
			/* 41 */ "Cinema 7, Line 2: Koopa in castle #7. All" ,
			/* 42 */ "Cinema 7, Line 1: Mario has defeated Larry" ,
			
			/* 43 */ "Cinema BG: Underground" ,
			/* 44 */ "Cinema BG: Chocolate Island" ,
			
			/* 45 */ "Cinema FG: Castle" ,
			
			/* 46 */ "Completely black" ,
			
			/* 47 */ "THE END" ,
			
			/* 48 */ "Lakitu et al. enemy names" ,
			/* 49 */ "Hammer Brother et al. enemy names" ,
			/* 4A */ "Sumo Brother et al. enemy names" ,
			/* 4B */ "Banzai Bill et al. enemy names" ,
			/* 4C */ "Dino-Rhino et al. enemy names" ,
			/* 4D */ "Blargg et al. enemy names" ,
			/* 4E */ "Rip van Fish et al. enemy names" ,
			/* 4F */ "Big Boo et al. enemy names" ,
			/* 50 */ "Dry Bones et al. enemy names" ,
			/* 51 */ "Fishbone et al. enemy names" ,
			/* 52 */ "Reznor enemy name" ,
			/* 53 */ "Mechakoopas enemy name" ,
			/* 54 */ "Bowser/Koopa kids enemy names" ,
			
			/* 55 */ "Cinema BG: Overworld"
		};
		
		///<summary>Pointers of the palettes for the 5 tilesets in the game</summary>
		public static PaletteData[] palettePointers = new PaletteData[] {
			new PaletteData("&Forest",       0x3358, 0x3370, 0x3378, 0x3380, 0x3388),
			new PaletteData("&Castle",       0x32F8, 0x3370, 0x386C, 0x3380, 0x3388),
			new PaletteData("&Ghost House",  0x3340, 0x3370, 0x3378, 0x3380, 0x3388),
			new PaletteData("&Title Screen", 0x32E0, 0x383C, 0x3844, 0x382C, 0x3834),
			new PaletteData("&Overworld",    0x32E0, 0x37EC, 0x37F4, 0x37FC, 0x3804)
		};
		
		///<summary>Background colors that can be chosen in the editor</summary>
		public static BgColorData[] bgColors = new BgColorData[] {
			new BgColorData("&Purple",  0x80, 0x00, 0x80),
			new BgColorData("&Black",   0x00, 0x00, 0x00),
			new BgColorData("&Sky",     0x00, 0x60, 0xB8)
		};

		///<summary>Pointers to the default tileset images</summary>  
		public static int[] tilesetImagePointers = new int[] {
			0x59549, 0x59087, 0x59294,
			0x59AE0, 0x5A221, 0x595DE,
			0x59A17
		};

		///<summary>Image names for the default tileset images</summary>  
		public static string[] tilesetImageNames = new string[] {
			"Water", "Beta Cage", "Smasher",
			"Windows", "Cave", "Fog",
			"Fish"
		};
		#endregion
    }
}
