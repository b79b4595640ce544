/*
 * Runs the main editor window, which shows a 64×64 grid of 8×8 tiles in a 512×512 picture box and
 * turns menu clicks and mouse input into calls on the static Program class. Mouse handlers convert
 * pixel positions to tile coordinates with a shift by 3, then paint, fill, pick tiles or build a
 * rectangular selection according to Program.drawMode. Mode changes go through
 * tiles.setDrawingMode, and ModeChange does the selection work: entering Move lifts the selected
 * tiles out of Program.romMap, or places the copied ones, as a floating block. Leaving Move either
 * writes the block back with Flatten or, after Delete, drops it. Copy and Paste share a clipboard
 * held in the C-prefixed fields, and the doPasteInstead and doDeleteSelection flags tell
 * ModeChange which path to take.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using IXVOTOR.Exceptions;
using IXVOTOR.File;
using IXVOTOR.Graphics;
using IXVOTOR.SMW;
using Color = IXVOTOR.Graphics.Color;

namespace Terra_Stripe {
	/// <summary>
	/// The form keeps the editing state for one image at a time; tile data and rendering stay in
	/// Program, and the form holds only view and selection state.
	/// </summary>
	public class MainForm : Form {

		#region Fields

		private IContainer components;
		private PictureBox pictureBox1;
		private OpenFileDialog openFileDialog1;
		private MenuStrip menuStrip1;
		private ToolStripMenuItem fileToolStripMenuItem;
		private ToolStripMenuItem loadROMToolStripMenuItem;
		private ToolStripMenuItem loadImageToolStripMenuItem;
		private ToolStripMenuItem importImageToolStripMenuItem;
		private ToolStripMenuItem exportImageToolStripMenuItem;
		private ToolStripMenuItem quitToolStripMenuItem;
		private ToolStripMenuItem imageToolStripMenuItem;
		private ToolStripMenuItem clearImageToolStripMenuItem;
		private ToolStripMenuItem aboutToolStripMenuItem;
		private ToolStripMenuItem aboutToolStripMenuItem1;
		private OpenFileDialog openFileDialog2;
		private ToolStripMenuItem viewToolStripMenuItem;
		private ToolStripMenuItem displayPrioritiesToolStripMenuItem;
		private ToolStripMenuItem showAllPrioritiesToolStripMenuItem;
		private ToolStripMenuItem showHighPriorityToolStripMenuItem;
		private ToolStripMenuItem showLowPriorityToolStripMenuItem;
		private ToolStripMenuItem cloneToolStripMenuItem;
		private ToolStripMenuItem copyLeftHalfToRightToolStripMenuItem;
		private ToolStripMenuItem copyRightHalfToLeftToolStripMenuItem;
		private ToolStripMenuItem shiftToolStripMenuItem;
		private ToolStripMenuItem showNullTilesToolStripMenuItem;
		private ToolStripMenuItem paletteToolStripMenuItem;
		private ToolStripMenuItem backgroundColorToolStripMenuItem;
		private ToolStripMenuItem showPaletteToolStripMenuItem;
		private SaveFileDialog saveFileDialog1;
		private ToolStripMenuItem saveImageToolStripMenuItem;
		private ToolStripSeparator toolStripSeparator1;
		private ToolStripSeparator toolStripSeparator2;
		private ToolStripSeparator toolStripSeparator3;
		private ToolStripSeparator toolStripSeparator5;
		private ToolStripSeparator toolStripSeparator4;
		private ToolStripMenuItem changePriorityToolStripMenuItem;
		private ToolStripMenuItem setImageToHighPriorityToolStripMenuItem;
		private ToolStripMenuItem setImageToLowPriorityToolStripMenuItem;
		private ToolStripMenuItem pointerManagementToolStripMenuItem;
		private ToolStripMenuItem undoToolStripMenuItem;
		private ToolStripMenuItem redoToolStripMenuItem;
		private ToolStripSeparator toolStripSeparator7;
		private ToolStripMenuItem statusBarWarningToolStripMenuItem;
		private ToolStripSeparator toolStripSeparator8;
		private StatusStrip statusStrip1;
		private ToolStripStatusLabel toolStripStatusLabel1;
		private ToolStripStatusLabel toolStripStatusLabel3;
		private ToolStripStatusLabel toolStripStatusLabel2;
		private ToolStripStatusLabel toolStripStatusLabel4;
		private ToolStripMenuItem copyToolStripMenuItem;
		private ToolStripSeparator toolStripSeparator9;
		private ToolStripMenuItem cutToolStripMenuItem;
		private ToolStripMenuItem pasteToolStripMenuItem;
		private ToolStripMenuItem deleteToolStripMenuItem;
		private ToolStripMenuItem freeSpaceToolStripMenuItem;
		private ToolStripMenuItem showStripesOnLoadToolStripMenuItem;

		/// <summary>
		/// Set while a left-button stroke is active; MouseUp clears it, and MouseDown will not
		/// start a right-button pick while it is set.
		/// </summary>
		private bool drawing;
		/// <summary>
		/// Set while the right button is held to pick tiles; MouseDown will not start a left-button
		/// stroke while it is set.
		/// </summary>
		private bool taking;
		/// <summary>
		/// Tracks whether the palette window is shown; PalShower flips the window based on this
		/// value before storing the new one.
		/// </summary>
		private bool palshow = false;

		/// <summary>
		/// Becomes true after the first Copy and stays true, so Paste stays enabled even when no
		/// selection exists.
		/// </summary>
		private bool hasCopied = false;
		/// <summary>
		/// Set by Delete so the next ModeChange out of Move skips Flatten and the lifted tiles stay
		/// removed.
		/// </summary>
		private bool doDeleteSelection = false;
		/// <summary>
		/// Set by Paste so the next ModeChange into Move builds the floating block from the
		/// clipboard instead of lifting from the field.
		/// </summary>
		private bool doPasteInstead = false;

		/// <summary>
		/// The field image without any selection overlay; DrawRealField restores it and Lift
		/// re-renders it after taking the tiles out.
		/// </summary>
		private Bitmap trueImage;
		/// <summary>
		/// The field image with the selection border drawn on it; Lift copies tile pixels from
		/// here, so the floating block keeps its border.
		/// </summary>
		private Bitmap selectVisibleImage;
		/// <summary>
		/// In Select mode X1/Y1 is the anchor tile and X2/Y2 the tile under the mouse, in either
		/// order, each 0–63. In Move mode X1/Y1 is the block's top-left tile and X2/Y2 the last
		/// tile the mouse grabbed.
		/// </summary>
		private uint selectX1;
		private uint selectX2;
		private uint selectY1;
		private uint selectY2;
		/// <summary>
		/// Width and height of the floating block in tiles, set by Lift or by a paste.
		/// </summary>
		private uint selectW;
		private uint selectH;
		public bool hasSelection = false;

		/// <summary>
		/// Tile entries of the floating block, indexed from its own top-left corner; Flatten writes
		/// them back at selectX1/selectY1.
		/// </summary>
		private Tilemap selectionMap;
		/// <summary>
		/// Pixels of the floating block, 8×W by 8×H, which Hover copies onto the field each time
		/// the block moves.
		/// </summary>
		private Bitmap selectionImage;

		/// <summary>
		/// Clipboard snapshot taken by Copy. CselectionMap shares the selection's Tilemap object,
		/// and ModeChange clones it when pasting.
		/// </summary>
		private uint CselectX1;
		private uint CselectX2;
		private uint CselectY1;
		private uint CselectY2;
		private uint CselectW;
		private uint CselectH;
		private Tilemap CselectionMap;

		TileSelector tiles;
		PaletteShower pals;

		/// <summary>
		/// Index order matters: PriorityMenuClick maps position 0 to all priorities, 1 to high and
		/// 2 to low.
		/// </summary>
		ToolStripMenuItem[] priorities;
		#endregion Fields

		#region Disposal

		/// <summary>
		/// Disposes the designer container only on an explicit dispose, then lets the base form
		/// release its handle.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion Disposal

		#region InitializeComponent()

		/// <summary>
		/// Builds the menus, dialogs, status bar and the 512×512 picture box, and wires every
		/// handler named in this class.
		/// </summary>
		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
			this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
			this.menuStrip1 = new System.Windows.Forms.MenuStrip();
			this.fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.loadROMToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.loadImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
			this.saveImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.importImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.exportImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
			this.pointerManagementToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.freeSpaceToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator8 = new System.Windows.Forms.ToolStripSeparator();
			this.quitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.imageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.undoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.redoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator9 = new System.Windows.Forms.ToolStripSeparator();
			this.cutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.copyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.pasteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.clearImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator5 = new System.Windows.Forms.ToolStripSeparator();
			this.changePriorityToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.setImageToHighPriorityToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.setImageToLowPriorityToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.cloneToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.copyLeftHalfToRightToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.copyRightHalfToLeftToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.shiftToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.viewToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.backgroundColorToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.paletteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.displayPrioritiesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showAllPrioritiesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showHighPriorityToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showLowPriorityToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
			this.showNullTilesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showPaletteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator7 = new System.Windows.Forms.ToolStripSeparator();
			this.statusBarWarningToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.showStripesOnLoadToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.aboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.aboutToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
			this.openFileDialog2 = new System.Windows.Forms.OpenFileDialog();
			this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
			this.statusStrip1 = new System.Windows.Forms.StatusStrip();
			this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusLabel2 = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusLabel3 = new System.Windows.Forms.ToolStripStatusLabel();
			this.toolStripStatusLabel4 = new System.Windows.Forms.ToolStripStatusLabel();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.menuStrip1.SuspendLayout();
			this.statusStrip1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
			this.SuspendLayout();
			// 
			// openFileDialog1
			// 
			this.openFileDialog1.Filter = "SMW ROMs (*.smc)|*.smc";
			this.openFileDialog1.Title = "Load ROM";
			// 
			// menuStrip1
			// 
			this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileToolStripMenuItem,
            this.imageToolStripMenuItem,
            this.viewToolStripMenuItem,
            this.aboutToolStripMenuItem});
			this.menuStrip1.Location = new System.Drawing.Point(0, 0);
			this.menuStrip1.Name = "menuStrip1";
			this.menuStrip1.Size = new System.Drawing.Size(512, 24);
			this.menuStrip1.TabIndex = 2;
			this.menuStrip1.Text = "menuStrip1";
			this.menuStrip1.ItemClicked += new System.Windows.Forms.ToolStripItemClickedEventHandler(this.menuStrip1_ItemClicked);
			// 
			// fileToolStripMenuItem
			// 
			this.fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.loadROMToolStripMenuItem,
            this.loadImageToolStripMenuItem,
            this.toolStripSeparator1,
            this.saveImageToolStripMenuItem,
            this.toolStripSeparator2,
            this.importImageToolStripMenuItem,
            this.exportImageToolStripMenuItem,
            this.toolStripSeparator3,
            this.pointerManagementToolStripMenuItem,
            this.freeSpaceToolStripMenuItem,
            this.toolStripSeparator8,
            this.quitToolStripMenuItem});
			this.fileToolStripMenuItem.Name = "fileToolStripMenuItem";
			this.fileToolStripMenuItem.Size = new System.Drawing.Size(35, 20);
			this.fileToolStripMenuItem.Text = "&File";
			// 
			// loadROMToolStripMenuItem
			// 
			this.loadROMToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.openHS;
			this.loadROMToolStripMenuItem.Name = "loadROMToolStripMenuItem";
			this.loadROMToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.loadROMToolStripMenuItem.Text = "Load &ROM...";
			this.loadROMToolStripMenuItem.Click += new System.EventHandler(this.loadROMToolStripMenuItem_Click);
			// 
			// loadImageToolStripMenuItem
			// 
			this.loadImageToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.ThumbnailLoadingHS;
			this.loadImageToolStripMenuItem.Name = "loadImageToolStripMenuItem";
			this.loadImageToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.loadImageToolStripMenuItem.Text = "&Load Image...";
			this.loadImageToolStripMenuItem.Click += new System.EventHandler(this.loadImageToolStripMenuItem_Click);
			// 
			// toolStripSeparator1
			// 
			this.toolStripSeparator1.Name = "toolStripSeparator1";
			this.toolStripSeparator1.Size = new System.Drawing.Size(151, 6);
			// 
			// saveImageToolStripMenuItem
			// 
			this.saveImageToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.saveHS;
			this.saveImageToolStripMenuItem.Name = "saveImageToolStripMenuItem";
			this.saveImageToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.saveImageToolStripMenuItem.Text = "&Save Image...";
			this.saveImageToolStripMenuItem.Click += new System.EventHandler(this.saveImageToolStripMenuItem_Click);
			// 
			// toolStripSeparator2
			// 
			this.toolStripSeparator2.Name = "toolStripSeparator2";
			this.toolStripSeparator2.Size = new System.Drawing.Size(151, 6);
			// 
			// importImageToolStripMenuItem
			// 
			this.importImageToolStripMenuItem.Name = "importImageToolStripMenuItem";
			this.importImageToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.importImageToolStripMenuItem.Text = "&Import Image...";
			this.importImageToolStripMenuItem.Click += new System.EventHandler(this.importImageToolStripMenuItem_Click);
			// 
			// exportImageToolStripMenuItem
			// 
			this.exportImageToolStripMenuItem.Name = "exportImageToolStripMenuItem";
			this.exportImageToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.exportImageToolStripMenuItem.Text = "&Export Image...";
			this.exportImageToolStripMenuItem.Click += new System.EventHandler(this.exportImageToolStripMenuItem_Click);
			// 
			// toolStripSeparator3
			// 
			this.toolStripSeparator3.Name = "toolStripSeparator3";
			this.toolStripSeparator3.Size = new System.Drawing.Size(151, 6);
			// 
			// pointerManagementToolStripMenuItem
			// 
			this.pointerManagementToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.DeleteHS;
			this.pointerManagementToolStripMenuItem.Name = "pointerManagementToolStripMenuItem";
			this.pointerManagementToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.pointerManagementToolStripMenuItem.Text = "Image &Deleter...";
			this.pointerManagementToolStripMenuItem.Click += new System.EventHandler(this.pointerManagementToolStripMenuItem_Click);
			// 
			// freeSpaceToolStripMenuItem
			// 
			this.freeSpaceToolStripMenuItem.Name = "freeSpaceToolStripMenuItem";
			this.freeSpaceToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.freeSpaceToolStripMenuItem.Text = "&Free Space...";
			this.freeSpaceToolStripMenuItem.Visible = false;
			this.freeSpaceToolStripMenuItem.Click += new System.EventHandler(this.DebugSpaceClick);
			// 
			// toolStripSeparator8
			// 
			this.toolStripSeparator8.Name = "toolStripSeparator8";
			this.toolStripSeparator8.Size = new System.Drawing.Size(151, 6);
			// 
			// quitToolStripMenuItem
			// 
			this.quitToolStripMenuItem.Name = "quitToolStripMenuItem";
			this.quitToolStripMenuItem.Size = new System.Drawing.Size(154, 22);
			this.quitToolStripMenuItem.Text = "E&xit";
			this.quitToolStripMenuItem.Click += new System.EventHandler(this.quitToolStripMenuItem_Click);
			// 
			// imageToolStripMenuItem
			// 
			this.imageToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.undoToolStripMenuItem,
            this.redoToolStripMenuItem,
            this.toolStripSeparator9,
            this.cutToolStripMenuItem,
            this.copyToolStripMenuItem,
            this.pasteToolStripMenuItem,
            this.deleteToolStripMenuItem,
            this.clearImageToolStripMenuItem,
            this.toolStripSeparator5,
            this.changePriorityToolStripMenuItem,
            this.cloneToolStripMenuItem,
            this.shiftToolStripMenuItem});
			this.imageToolStripMenuItem.Name = "imageToolStripMenuItem";
			this.imageToolStripMenuItem.Size = new System.Drawing.Size(37, 20);
			this.imageToolStripMenuItem.Text = "&Edit";
			// 
			// undoToolStripMenuItem
			// 
			this.undoToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.Edit_UndoHS;
			this.undoToolStripMenuItem.Name = "undoToolStripMenuItem";
			this.undoToolStripMenuItem.ShortcutKeyDisplayString = "Ctrl+Z";
			this.undoToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Z | System.Windows.Forms.Keys.Control)));
			this.undoToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.undoToolStripMenuItem.Text = "&Undo";
			this.undoToolStripMenuItem.Click += new System.EventHandler(this.undoToolStripMenuItem_Click);
			// 
			// redoToolStripMenuItem
			// 
			this.redoToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.Edit_RedoHS;
			this.redoToolStripMenuItem.Name = "redoToolStripMenuItem";
			this.redoToolStripMenuItem.ShortcutKeyDisplayString = "Ctrl+Y";
			this.redoToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.Y | System.Windows.Forms.Keys.Control)));
			this.redoToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.redoToolStripMenuItem.Text = "&Redo";
			this.redoToolStripMenuItem.Click += new System.EventHandler(this.redoToolStripMenuItem_Click);
			// 
			// toolStripSeparator9
			// 
			this.toolStripSeparator9.Name = "toolStripSeparator9";
			this.toolStripSeparator9.Size = new System.Drawing.Size(149, 6);
			// 
			// cutToolStripMenuItem
			// 
			this.cutToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.CutHS;
			this.cutToolStripMenuItem.Name = "cutToolStripMenuItem";
			this.cutToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.X | System.Windows.Forms.Keys.Control)));
			this.cutToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.cutToolStripMenuItem.Text = "Cu&t";
			this.cutToolStripMenuItem.Click += new System.EventHandler(this.cutToolStripMenuItem_Click);
			// 
			// copyToolStripMenuItem
			// 
			this.copyToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.CopyHS;
			this.copyToolStripMenuItem.Name = "copyToolStripMenuItem";
			this.copyToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.C | System.Windows.Forms.Keys.Control)));
			this.copyToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.copyToolStripMenuItem.Text = "&Copy";
			this.copyToolStripMenuItem.Click += new System.EventHandler(this.copyToolStripMenuItem_Click);
			// 
			// pasteToolStripMenuItem
			// 
			this.pasteToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.PasteHS;
			this.pasteToolStripMenuItem.Name = "pasteToolStripMenuItem";
			this.pasteToolStripMenuItem.ShortcutKeys = ((System.Windows.Forms.Keys)((System.Windows.Forms.Keys.V | System.Windows.Forms.Keys.Control)));
			this.pasteToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.pasteToolStripMenuItem.Text = "&Paste";
			this.pasteToolStripMenuItem.Click += new System.EventHandler(this.pasteToolStripMenuItem_Click);
			// 
			// deleteToolStripMenuItem
			// 
			this.deleteToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.DeleteHS;
			this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
			this.deleteToolStripMenuItem.ShortcutKeys = System.Windows.Forms.Keys.Delete;
			this.deleteToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.deleteToolStripMenuItem.Text = "&Delete";
			this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click);
			// 
			// clearImageToolStripMenuItem
			// 
			this.clearImageToolStripMenuItem.Image = global::Terra_Stripe.Properties.Resources.DocumentHS;
			this.clearImageToolStripMenuItem.Name = "clearImageToolStripMenuItem";
			this.clearImageToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.clearImageToolStripMenuItem.Text = "Clear &Image";
			this.clearImageToolStripMenuItem.Visible = false;
			this.clearImageToolStripMenuItem.Click += new System.EventHandler(this.clearImageToolStripMenuItem_Click);
			// 
			// toolStripSeparator5
			// 
			this.toolStripSeparator5.Name = "toolStripSeparator5";
			this.toolStripSeparator5.Size = new System.Drawing.Size(149, 6);
			// 
			// changePriorityToolStripMenuItem
			// 
			this.changePriorityToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.setImageToHighPriorityToolStripMenuItem,
            this.setImageToLowPriorityToolStripMenuItem});
			this.changePriorityToolStripMenuItem.Name = "changePriorityToolStripMenuItem";
			this.changePriorityToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.changePriorityToolStripMenuItem.Text = "C&hange Priority";
			// 
			// setImageToHighPriorityToolStripMenuItem
			// 
			this.setImageToHighPriorityToolStripMenuItem.Name = "setImageToHighPriorityToolStripMenuItem";
			this.setImageToHighPriorityToolStripMenuItem.Size = new System.Drawing.Size(197, 22);
			this.setImageToHighPriorityToolStripMenuItem.Text = "Set Image to &High Priority";
			this.setImageToHighPriorityToolStripMenuItem.Click += new System.EventHandler(this.setImageToHighPriorityToolStripMenuItem_Click);
			// 
			// setImageToLowPriorityToolStripMenuItem
			// 
			this.setImageToLowPriorityToolStripMenuItem.Name = "setImageToLowPriorityToolStripMenuItem";
			this.setImageToLowPriorityToolStripMenuItem.Size = new System.Drawing.Size(197, 22);
			this.setImageToLowPriorityToolStripMenuItem.Text = "Set Image to &Low Priority";
			this.setImageToLowPriorityToolStripMenuItem.Click += new System.EventHandler(this.setImageToLowPriorityToolStripMenuItem_Click);
			// 
			// cloneToolStripMenuItem
			// 
			this.cloneToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.copyLeftHalfToRightToolStripMenuItem,
            this.copyRightHalfToLeftToolStripMenuItem});
			this.cloneToolStripMenuItem.Name = "cloneToolStripMenuItem";
			this.cloneToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.cloneToolStripMenuItem.Text = "C&lone";
			this.cloneToolStripMenuItem.Visible = false;
			// 
			// copyLeftHalfToRightToolStripMenuItem
			// 
			this.copyLeftHalfToRightToolStripMenuItem.Name = "copyLeftHalfToRightToolStripMenuItem";
			this.copyLeftHalfToRightToolStripMenuItem.Size = new System.Drawing.Size(186, 22);
			this.copyLeftHalfToRightToolStripMenuItem.Text = "Clone &Left Half to Right";
			this.copyLeftHalfToRightToolStripMenuItem.Click += new System.EventHandler(this.copyLeftHalfToRightToolStripMenuItem_Click);
			// 
			// copyRightHalfToLeftToolStripMenuItem
			// 
			this.copyRightHalfToLeftToolStripMenuItem.Name = "copyRightHalfToLeftToolStripMenuItem";
			this.copyRightHalfToLeftToolStripMenuItem.Size = new System.Drawing.Size(186, 22);
			this.copyRightHalfToLeftToolStripMenuItem.Text = "Clone &Right Half to Left";
			this.copyRightHalfToLeftToolStripMenuItem.Click += new System.EventHandler(this.copyRightHalfToLeftToolStripMenuItem_Click);
			// 
			// shiftToolStripMenuItem
			// 
			this.shiftToolStripMenuItem.Name = "shiftToolStripMenuItem";
			this.shiftToolStripMenuItem.Size = new System.Drawing.Size(152, 22);
			this.shiftToolStripMenuItem.Text = "&Shift...";
			this.shiftToolStripMenuItem.Visible = false;
			this.shiftToolStripMenuItem.Click += new System.EventHandler(this.shiftToolStripMenuItem_Click);
			// 
			// viewToolStripMenuItem
			// 
			this.viewToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.backgroundColorToolStripMenuItem,
            this.paletteToolStripMenuItem,
            this.displayPrioritiesToolStripMenuItem,
            this.toolStripSeparator4,
            this.showNullTilesToolStripMenuItem,
            this.showPaletteToolStripMenuItem,
            this.toolStripSeparator7,
            this.statusBarWarningToolStripMenuItem,
            this.showStripesOnLoadToolStripMenuItem});
			this.viewToolStripMenuItem.Name = "viewToolStripMenuItem";
			this.viewToolStripMenuItem.Size = new System.Drawing.Size(41, 20);
			this.viewToolStripMenuItem.Text = "&View";
			// 
			// backgroundColorToolStripMenuItem
			// 
			this.backgroundColorToolStripMenuItem.Name = "backgroundColorToolStripMenuItem";
			this.backgroundColorToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.backgroundColorToolStripMenuItem.Text = "&Background Color";
			// 
			// paletteToolStripMenuItem
			// 
			this.paletteToolStripMenuItem.Name = "paletteToolStripMenuItem";
			this.paletteToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.paletteToolStripMenuItem.Text = "&Palette";
			// 
			// displayPrioritiesToolStripMenuItem
			// 
			this.displayPrioritiesToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.showAllPrioritiesToolStripMenuItem,
            this.showHighPriorityToolStripMenuItem,
            this.showLowPriorityToolStripMenuItem});
			this.displayPrioritiesToolStripMenuItem.Name = "displayPrioritiesToolStripMenuItem";
			this.displayPrioritiesToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.displayPrioritiesToolStripMenuItem.Text = "P&riorities";
			// 
			// showAllPrioritiesToolStripMenuItem
			// 
			this.showAllPrioritiesToolStripMenuItem.Checked = true;
			this.showAllPrioritiesToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.showAllPrioritiesToolStripMenuItem.Name = "showAllPrioritiesToolStripMenuItem";
			this.showAllPrioritiesToolStripMenuItem.Size = new System.Drawing.Size(161, 22);
			this.showAllPrioritiesToolStripMenuItem.Text = "Show &All Priorities";
			this.showAllPrioritiesToolStripMenuItem.Click += new System.EventHandler(this.PriorityMenuClick);
			// 
			// showHighPriorityToolStripMenuItem
			// 
			this.showHighPriorityToolStripMenuItem.Name = "showHighPriorityToolStripMenuItem";
			this.showHighPriorityToolStripMenuItem.Size = new System.Drawing.Size(161, 22);
			this.showHighPriorityToolStripMenuItem.Text = "Show &High Priority";
			this.showHighPriorityToolStripMenuItem.Click += new System.EventHandler(this.PriorityMenuClick);
			// 
			// showLowPriorityToolStripMenuItem
			// 
			this.showLowPriorityToolStripMenuItem.Name = "showLowPriorityToolStripMenuItem";
			this.showLowPriorityToolStripMenuItem.Size = new System.Drawing.Size(161, 22);
			this.showLowPriorityToolStripMenuItem.Text = "Show &Low Priority";
			this.showLowPriorityToolStripMenuItem.Click += new System.EventHandler(this.PriorityMenuClick);
			// 
			// toolStripSeparator4
			// 
			this.toolStripSeparator4.Name = "toolStripSeparator4";
			this.toolStripSeparator4.Size = new System.Drawing.Size(174, 6);
			// 
			// showNullTilesToolStripMenuItem
			// 
			this.showNullTilesToolStripMenuItem.Checked = true;
			this.showNullTilesToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.showNullTilesToolStripMenuItem.Name = "showNullTilesToolStripMenuItem";
			this.showNullTilesToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.showNullTilesToolStripMenuItem.Text = "Show &Null Tiles";
			this.showNullTilesToolStripMenuItem.Click += new System.EventHandler(this.showNullTilesToolStripMenuItem_Click);
			// 
			// showPaletteToolStripMenuItem
			// 
			this.showPaletteToolStripMenuItem.Name = "showPaletteToolStripMenuItem";
			this.showPaletteToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.showPaletteToolStripMenuItem.Text = "Show Pa&lette";
			this.showPaletteToolStripMenuItem.Click += new System.EventHandler(this.showPaletteToolStripMenuItem_Click);
			// 
			// toolStripSeparator7
			// 
			this.toolStripSeparator7.Name = "toolStripSeparator7";
			this.toolStripSeparator7.Size = new System.Drawing.Size(174, 6);
			// 
			// statusBarWarningToolStripMenuItem
			// 
			this.statusBarWarningToolStripMenuItem.Checked = true;
			this.statusBarWarningToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.statusBarWarningToolStripMenuItem.Name = "statusBarWarningToolStripMenuItem";
			this.statusBarWarningToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.statusBarWarningToolStripMenuItem.Text = "Status Bar &Warning";
			this.statusBarWarningToolStripMenuItem.Click += new System.EventHandler(this.statusBarWarningToolStripMenuItem_Click);
			// 
			// showStripesOnLoadToolStripMenuItem
			// 
			this.showStripesOnLoadToolStripMenuItem.Name = "showStripesOnLoadToolStripMenuItem";
			this.showStripesOnLoadToolStripMenuItem.Size = new System.Drawing.Size(177, 22);
			this.showStripesOnLoadToolStripMenuItem.Text = "Show &Stripes on Load";
			this.showStripesOnLoadToolStripMenuItem.Visible = false;
			this.showStripesOnLoadToolStripMenuItem.Click += new System.EventHandler(this.DebugStripesClick);
			// 
			// aboutToolStripMenuItem
			// 
			this.aboutToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.aboutToolStripMenuItem1});
			this.aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
			this.aboutToolStripMenuItem.Size = new System.Drawing.Size(40, 20);
			this.aboutToolStripMenuItem.Text = "&Help";
			// 
			// aboutToolStripMenuItem1
			// 
			this.aboutToolStripMenuItem1.Name = "aboutToolStripMenuItem1";
			this.aboutToolStripMenuItem1.Size = new System.Drawing.Size(115, 22);
			this.aboutToolStripMenuItem1.Text = "&About...";
			this.aboutToolStripMenuItem1.Click += new System.EventHandler(this.aboutToolStripMenuItem1_Click);
			// 
			// openFileDialog2
			// 
			this.openFileDialog2.Filter = "Stripe Image (*.stim)|*.stim";
			this.openFileDialog2.Title = "Import Stripe Image";
			// 
			// saveFileDialog1
			// 
			this.saveFileDialog1.Filter = "Stripe Image (*.stim)|*.stim";
			this.saveFileDialog1.Title = "Export Stripe Image";
			// 
			// statusStrip1
			// 
			this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabel1,
            this.toolStripStatusLabel2,
            this.toolStripStatusLabel3,
            this.toolStripStatusLabel4});
			this.statusStrip1.Location = new System.Drawing.Point(0, 536);
			this.statusStrip1.Name = "statusStrip1";
			this.statusStrip1.Size = new System.Drawing.Size(512, 22);
			this.statusStrip1.SizingGrip = false;
			this.statusStrip1.TabIndex = 3;
			this.statusStrip1.Text = "statusStrip1";
			// 
			// toolStripStatusLabel1
			// 
			this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
			this.toolStripStatusLabel1.Size = new System.Drawing.Size(85, 17);
			this.toolStripStatusLabel1.Text = "placeholder text";
			// 
			// toolStripStatusLabel2
			// 
			this.toolStripStatusLabel2.Name = "toolStripStatusLabel2";
			this.toolStripStatusLabel2.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.toolStripStatusLabel2.Size = new System.Drawing.Size(267, 17);
			this.toolStripStatusLabel2.Spring = true;
			// 
			// toolStripStatusLabel3
			// 
			this.toolStripStatusLabel3.Name = "toolStripStatusLabel3";
			this.toolStripStatusLabel3.Size = new System.Drawing.Size(85, 17);
			this.toolStripStatusLabel3.Text = "placeholder text";
			this.toolStripStatusLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// toolStripStatusLabel4
			// 
			this.toolStripStatusLabel4.AutoSize = false;
			this.toolStripStatusLabel4.Name = "toolStripStatusLabel4";
			this.toolStripStatusLabel4.Size = new System.Drawing.Size(60, 17);
			this.toolStripStatusLabel4.Text = "placeholder text";
			this.toolStripStatusLabel4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// pictureBox1
			// 
			this.pictureBox1.Cursor = System.Windows.Forms.Cursors.Default;
			this.pictureBox1.Location = new System.Drawing.Point(0, 24);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(512, 512);
			this.pictureBox1.TabIndex = 0;
			this.pictureBox1.TabStop = false;
			this.pictureBox1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseMove);
			this.pictureBox1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseDown);
			this.pictureBox1.MouseUp += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseUp);
			// 
			// MainForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(512, 558);
			this.Controls.Add(this.statusStrip1);
			this.Controls.Add(this.pictureBox1);
			this.Controls.Add(this.menuStrip1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MainMenuStrip = this.menuStrip1;
			this.MaximizeBox = false;
			this.Name = "MainForm";
			this.Text = "Terra Stripe";
			this.Load += new System.EventHandler(this.Form1_Load);
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
			this.menuStrip1.ResumeLayout(false);
			this.menuStrip1.PerformLayout();
			this.statusStrip1.ResumeLayout(false);
			this.statusStrip1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion InitializeComponent()

		/// <summary>
		/// rom enables actions that need a loaded ROM; image enables actions that edit an open
		/// image. Undo and redo start from the image flag here, and UndoStatus refines them later.
		/// </summary>
		public void MenuStatus(bool rom, bool image) {
			
			loadImageToolStripMenuItem.Enabled = rom;
			importImageToolStripMenuItem.Enabled = rom;
			showPaletteToolStripMenuItem.Enabled = rom;
			clearImageToolStripMenuItem.Enabled = image;
			exportImageToolStripMenuItem.Enabled = image;
            pointerManagementToolStripMenuItem.Enabled = rom;
			cloneToolStripMenuItem.Enabled = image;
			shiftToolStripMenuItem.Enabled = image;
			saveImageToolStripMenuItem.Enabled = image;
			changePriorityToolStripMenuItem.Enabled = image;

			undoToolStripMenuItem.Enabled = image;
			redoToolStripMenuItem.Enabled = image;
		}

		public MainForm() {
			InitializeComponent();
		}

		/// <summary>
		/// Status labels begin blank. PrepareChoices must run before the first priority click,
		/// because PriorityMenuClick loops over the priorities array it fills.
		/// </summary>
		private void Form1_Load(object sender, EventArgs e) {
			this.toolStripStatusLabel1.Text = "";
			this.toolStripStatusLabel3.Text = "";
			this.toolStripStatusLabel4.Text = "";
			PrepareChoices();
			this.EnableSelectionEdits(false);
			MenuStatus(false, false);

			tiles = new TileSelector();
			pals = new PaletteShower();
		}

		/// <summary>
		/// The left status label holds general messages; toolStripDataText fills the two right-hand
		/// labels.
		/// </summary>
		public void toolStripText(String s) {
			this.toolStripStatusLabel1.Text = s;
		}

		public void toolStripDataText(String s1, String s2) {
			this.toolStripStatusLabel3.Text = s1;
			this.toolStripStatusLabel4.Text = s2;
		}

		private void menuStrip1_ItemClicked(object sender, ToolStripItemClickedEventArgs e) {

		}

		private void loadROMToolStripMenuItem_Click(object sender, EventArgs e) {
			if (openFileDialog1.ShowDialog(this) == DialogResult.OK) {
				Program.LoadRom(openFileDialog1.FileName);				
			}
		}

		private void loadImageToolStripMenuItem_Click(object sender, EventArgs e) {
			(new ImagePicker()).ShowDialog(this);
		}

		/// <summary>
		/// Storing b as trueImage makes it the base image that selection overlays draw on and that
		/// DrawRealField restores.
		/// </summary>
		public void DrawField(Bitmap b) {
			this.trueImage = b;
			pictureBox1.Image = b;
		}

		public void DrawRealField() {
			pictureBox1.Image = this.trueImage;
		}

		public void DrawTiles(Bitmap b) {
			tiles.DrawTiles(b);
		}

		public void DrawTile(Bitmap b) {
			tiles.DrawTile(b);
		}

		public void DrawPalette(Bitmap b) {
			pals.DrawPalette(b);
		}

		/// <summary>
		/// Opening the tile selector marks an image as open, which enables the image-dependent menu
		/// items.
		/// </summary>
		public void OpenTileSelector() {			
			MenuStatus(true, true);
			tiles.Show(this);
		}

		/// <summary>
		/// Hiding the selector drops the image-dependent items but leaves the ROM items enabled.
		/// </summary>
		public void CloseTileSelector() {
			MenuStatus(true, false);
			tiles.Hide();
		}

		private void importImageToolStripMenuItem_Click(object sender, EventArgs e) {
			if (openFileDialog2.ShowDialog(this) == DialogResult.OK) {
				Program.LoadImage(openFileDialog2.FileName);
			}
		}

		private void aboutToolStripMenuItem1_Click(object sender, EventArgs e) {
			About dialog = new About();
			dialog.ShowDialog(this);
		}

		private void quitToolStripMenuItem_Click(object sender, EventArgs e) {
			Program.Quit();
		}

		#region Unsafe Drawing

		/// <summary>
		/// Mouse input is ignored until Program.imageLoaded. The left button acts by mode, and the
		/// right button starts tile picking; the two cannot overlap.
		/// </summary>
		private void pictureBox1_MouseDown(object sender, MouseEventArgs e) {
			if (Program.imageLoaded) {
				if (e.Button == MouseButtons.Left && !taking) {
					switch (Program.drawMode) {
						case Program.DrawingMode.Bucket:
							// The undo point is saved before the bounds check, so a click outside
							// the field still records a step.
							Program.SaveUndo();
							if (e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
								// Shifting by 3 turns a pixel into its tile, for example pixel
								// (100, 37) into tile (12, 4).
								Program.FillTile(e.X >> 3, e.Y >> 3);
							}
							break;
						case Program.DrawingMode.Select:
							if (e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
								// Records the anchor corner, then runs MouseMove at once so a
								// single click already shows a one-tile border.
								this.selectX1 = (uint)(e.X >> 3);
								this.selectY1 = (uint)(e.Y >> 3);
								this.drawing = true;
								this.pictureBox1_MouseMove(sender, e);
							}
							break;
						case Program.DrawingMode.Move:
							if (e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
								// In Move mode X2/Y2 holds the tile where the block was grabbed,
								// and MouseMove measures drag distance from it.
								this.selectX2 = (uint)(e.X >> 3);
								this.selectY2 = (uint)(e.Y >> 3);
								this.drawing = true;
								this.pictureBox1_MouseMove(sender, e);
							}
							break;
						default:
							// Pen strokes save one undo point at press time, so the whole drag
							// undoes as one step.
							Program.SaveUndo();
							this.drawing = true;
							this.pictureBox1_MouseMove(sender, e);
							break;
					}
				} else if (e.Button == MouseButtons.Right && !drawing) {
					this.taking = true;
					this.pictureBox1_MouseMove(sender, e);
				}
			}
		}

		/// <summary>
		/// Releasing after a Select drag switches to Move, which turns the bordered rectangle into
		/// a floating block. Both stroke flags are cleared even when no image is loaded.
		/// </summary>
		private void pictureBox1_MouseUp(object sender, MouseEventArgs e) {
			if (Program.imageLoaded && this.drawing) {
				switch (Program.drawMode) {
					case Program.DrawingMode.Select:
						tiles.setDrawingMode(Program.DrawingMode.Move);
						hasSelection = true;
						break;
				}
			}
			this.drawing = false;
			this.taking = false;
		}

		/// <summary>
		/// Also serves MouseDown, which calls it directly to apply the first point of a stroke. The
		/// status readout at the end runs in every mode whenever the pointer is inside the field.
		/// </summary>
		private void pictureBox1_MouseMove(object sender, MouseEventArgs e) {
			if (!Program.imageLoaded) {
				this.drawing = false;
				this.taking = false;
			} else {
				if (drawing) {
					switch (Program.drawMode) {
						case Program.DrawingMode.Select:
							// The pointer is clamped to 0–511 instead of ignored, so dragging past
							// an edge stretches the selection to that edge.
							int x = e.X;
							int y = e.Y;
							if (x < 0) {
								x = 0;
							}
							if (y < 0) {
								y = 0;
							}
							if (x >= 512) {
								x = 511;
							}
							if (y >= 512) {
								y = 511;
							}
							this.selectX2 = (uint)(x >> 3);
							this.selectY2 = (uint)(y >> 3);
							// Normalised copies are used for drawing, while the fields keep drag
							// order, so dragging up or left still works.
							uint X1 = this.selectX1;
							uint Y1 = this.selectY1;
							uint X2 = this.selectX2;
							uint Y2 = this.selectY2;
							if (X1 > X2) {
								uint temp = X1;
								X1 = X2;
								X2 = temp;
							}
							if (Y1 > Y2) {
								uint temp = Y1;
								Y1 = Y2;
								Y2 = temp;
							}
							// Draws a two-tone border along the outer pixel rows and columns of
							// the rectangle in 4-pixel runs. For tiles 2–3 on the top edge, pixels
							// 16–19 are white, 20–23 black, 24–27 white and 28–31 black; the
							// bottom and left edges start with black and the right edge with
							// white.
							UnsafeBitmap u = UnsafeBitmap.FastCreate(trueImage);
							Color white = new Color(255, 255, 255);
							Color black = new Color(0, 0, 0);
							u.LockBitmap();
							for (uint X = X1; X <= X2; X++) {
								for (uint i = 0; i < 4; i++) {
									u[(X << 3) + i, (Y1 << 3)] = white;
									u[(X << 3) + i + 4, (Y1 << 3)] = black;
									u[(X << 3) + i, (Y2 << 3) + 7] = black;
									u[(X << 3) + i + 4, (Y2 << 3) + 7] = white;
								}
							}
							for (uint Y = Y1; Y <= Y2; Y++) {
								for (uint i = 0; i < 4; i++) {
									u[X1 << 3, (Y << 3) + i] = black;
									u[X1 << 3, (Y << 3) + i + 4] = white;
									u[(X2 << 3) + 7, (Y << 3) + i] = white;
									u[(X2 << 3) + 7, (Y << 3) + i + 4] = black;
								}
							}
							u.UnlockBitmap();
							// The bordered image is kept because Lift takes the floating block's
							// pixels from it.
							selectVisibleImage = u;
							pictureBox1.Image = u;
							break;
						case Program.DrawingMode.Pen:
							if (e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
								Program.PlaceTile((uint)(e.X >> 3), (uint)(e.Y >> 3));
							}
							break;
						case Program.DrawingMode.Move:
							if (e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
								// The offset from the grab tile moves the block's top-left corner;
								// e.g. grabbing tile 10 and moving to 13 adds 3 to selectX1.
								int DifX = (int)((e.X >> 3) - this.selectX2);
								int DifY = (int)((e.Y >> 3) - this.selectY2);
								int X = (int)(this.selectX1 + DifX);
								int Y = (int)(this.selectY1 + DifY);
								if (X < 0) {
									X = 0;
								}
								if (Y < 0) {
									Y = 0;
								}
								// Pulls the block back so it fits the 64-tile grid; with selectW 4
								// and X 62, X becomes 62 + (64 − 66) = 60.
								if (X + this.selectW > 64) {
									X += (int)(64 - (X + this.selectW));
								}
								if (Y + this.selectH > 64) {
									Y += (int)(64 - (Y + this.selectH));
								}
								// Repaints only when the clamped position changes. The grab tile
								// moves on with the pointer, so later offsets are measured from
								// the new spot.
								if (X != this.selectX1 || Y != this.selectY1) {
									this.selectX1 = (uint)X;
									this.selectY1 = (uint)Y;
									this.selectX2 = (uint)(e.X >> 3);
									this.selectY2 = (uint)(e.Y >> 3);
									this.Hover();
								}
							}
							break;
					}
				} else if (this.taking && e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
					// A right-button drag picks up the tile under the pointer at each move.
					Program.TakeTile((uint)(e.X >> 3), (uint)(e.Y >> 3));
				}
			}
			if (e.X >= 0 && e.X < 512 && e.Y >= 0 && e.Y < 512) {
				Program.UpdateStatusData((uint)(e.X >> 3), (uint)(e.Y >> 3));
			}
		}

		#endregion Unsafe Drawing

		/// <summary>
		/// Program.closing set means shutdown is already under way, so the form closes without
		/// asking; otherwise Program.Quit decides and a false result cancels the close.
		/// </summary>
		private void MainForm_FormClosing(object sender, FormClosingEventArgs e) {
			if (!Program.closing) {
				if (!Program.Quit()) {
					e.Cancel = true;
				}
			}
		}

		private void clearImageToolStripMenuItem_Click(object sender, EventArgs e) {

		}

		private void showNullTilesToolStripMenuItem_Click(object sender, EventArgs e) {
			// A floating block is committed by switching to Select before the field is
			// re-rendered; the same step opens the palette, priority and background handlers.
			if (Program.drawMode == Program.DrawingMode.Move) {
				ChangeMode(Program.DrawingMode.Select);
			}
			Program.showNull = !Program.showNull;
			showNullTilesToolStripMenuItem.Checked = Program.showNull;
			Program.RenderField();
		}

		/// <summary>
		/// Menu items act as radio buttons, and the item's position is the palette index, since
		/// PrepareChoices adds them in Program.palettePointers order.
		/// </summary>
		private void PaletteMenuClick(object sender, EventArgs e) {
			if (Program.drawMode == Program.DrawingMode.Move) {
				ChangeMode(Program.DrawingMode.Select);
			}
			ToolStripMenuItem self = (ToolStripMenuItem)sender;
			int i = 0;
			foreach (ToolStripMenuItem t in paletteToolStripMenuItem.DropDownItems) {
				t.Checked = (t == self);
				if (t.Checked) {
					Program.Palette(i);
				}
				i++;
			}
		}

		private void PriorityMenuClick(object sender, EventArgs e) {
			if (Program.drawMode == Program.DrawingMode.Move) {
				ChangeMode(Program.DrawingMode.Select);
			}
			ToolStripMenuItem self = (ToolStripMenuItem)sender;
			int j = 0;
			foreach (ToolStripMenuItem t in priorities) {
				t.Checked = (t == self);
				if (t.Checked) {
					// Position 0 sets priority to null (show all), 1 to true and 2 to false.
					Program.priority = (j == 0) ? (bool?)null : (j == 1);
					Program.RenderField();
				}
				j++;
			}
		}

		private void BackgroundMenuClick(object sender, EventArgs e) {
			if (Program.drawMode == Program.DrawingMode.Move) {
				ChangeMode(Program.DrawingMode.Select);
			}
			ToolStripMenuItem self = (ToolStripMenuItem)sender;
			int i = 0;
			// The checked item's position is the index passed to Program.Bg, matching
			// Program.bgColors order.
			foreach (ToolStripMenuItem t in backgroundColorToolStripMenuItem.DropDownItems) {
				t.Checked = (t == self);
				if (t.Checked) {
					Program.Bg(i);
				}
				i++;
			}
		}

		/// <summary>
		/// Fills the palette and background submenus from Program's tables, checks and applies
		/// entry 0 of each, and sets the priority item order.
		/// </summary>
		private void PrepareChoices() {
			for (int i = 0; i < Program.palettePointers.Length; i++) {
				ToolStripMenuItem n = new ToolStripMenuItem(Program.palettePointers[i].Name, null, this.PaletteMenuClick);
				paletteToolStripMenuItem.DropDownItems.Add(n);
				if (i == 0) {
					n.Checked = true;
				}
			}
			Program.Palette(0);
			for (int i = 0; i < Program.bgColors.Length; i++) {
				ToolStripMenuItem n = new ToolStripMenuItem(Program.bgColors[i].Name, null, this.BackgroundMenuClick);
				backgroundColorToolStripMenuItem.DropDownItems.Add(n);
				if (i == 0) {
					n.Checked = true;
				}
			}
			Program.Bg(0);
			priorities = new ToolStripMenuItem[3];
			priorities[0] = showAllPrioritiesToolStripMenuItem; 
			priorities[1] = showHighPriorityToolStripMenuItem; 
			priorities[2] = showLowPriorityToolStripMenuItem; 
		}

		private void showPaletteToolStripMenuItem_Click(object sender, EventArgs e) {
			this.PalShower(!this.palshow);
		}

		/// <summary>
		/// The window flips based on the stored flag, not on show, so callers pass the negation of
		/// palshow to keep window, flag and checkmark in step.
		/// </summary>
		public void PalShower(bool show) {
			if (this.palshow) {
				pals.Hide();
			} else {
				pals.Show(this);
			}
			this.palshow = show;
			showPaletteToolStripMenuItem.Checked = show;
		}

		private void exportImageToolStripMenuItem_Click(object sender, EventArgs e) {
			if (saveFileDialog1.ShowDialog(this) == DialogResult.OK) {
				Program.ExportImage(saveFileDialog1.FileName);
			}
		}

		private void copyLeftHalfToRightToolStripMenuItem_Click(object sender, EventArgs e) {

		}

		private void copyRightHalfToLeftToolStripMenuItem_Click(object sender, EventArgs e) {

		}

		private void shiftToolStripMenuItem_Click(object sender, EventArgs e) {
			(new Shifter()).ShowDialog();
		}

		private void DebugStripesClick(object sender, EventArgs e) {
			showStripesOnLoadToolStripMenuItem.Checked = !showStripesOnLoadToolStripMenuItem.Checked;
			Program.debugStripes = showStripesOnLoadToolStripMenuItem.Checked;
		}

		/// <summary>
		/// Opens a ROM only to build a FreeSpace scan, closing the file on every path before the
		/// finder dialog appears.
		/// </summary>
		private void DebugSpaceClick(object sender, EventArgs e) {
			if (openFileDialog1.ShowDialog(this) == DialogResult.OK) {
				RomFile Rom = null;
				FreeSpace Free;
				try {
					Rom = new RomFile(openFileDialog1.FileName);
					Free = new FreeSpace(Rom);
					Rom.Close();
				} catch (UnexpandedRomException) {
					if (Rom != null) {
						Rom.Close();
					}
					MessageBox.Show("This ROM is unexpanded and can't be saved to!\nSave a level at least once in Lunar Magic.", "Error!");
					return;
				} catch (Exception) {
					if (Rom != null) {
						Rom.Close();
					}
					MessageBox.Show("Failed to open ROM!", "Error!");
					return;
				}
				(new FreeSpaceFinder(Free)).ShowDialog(this);
			}
		}

		/// <summary>
		/// Returns false without changes once Program.debug is set; otherwise it reveals the two
		/// hidden debug items and returns true.
		/// </summary>
		public bool EnableDebug() {
			if (Program.debug) {
				return false;
			}
			showStripesOnLoadToolStripMenuItem.Visible = true;
			freeSpaceToolStripMenuItem.Visible = true;
			return true;
		}

		private void saveImageToolStripMenuItem_Click(object sender, EventArgs e) {
			(new ImageName()).ShowDialog(this);
		}

		/// <summary>
		/// An empty name leaves the bare title "Terra Stripe"; otherwise the name is appended after
		/// a dash.
		/// </summary>
		public void ImageName(String name) {
			String s = "Terra Stripe";
			if (name != "") {
				s += " - " + name;
			}
			this.Text = s;
		}

		private void setImageToHighPriorityToolStripMenuItem_Click(object sender, EventArgs e) {
			Program.ChangePriority(true);
		}

		private void setImageToLowPriorityToolStripMenuItem_Click(object sender, EventArgs e) {
			Program.ChangePriority(false);
		}

		private void undoToolStripMenuItem_Click(object sender, EventArgs e) {
			Program.Undo();
		}

		private void redoToolStripMenuItem_Click(object sender, EventArgs e) {
			Program.Redo();
		}

		public void UndoStatus(bool undo, bool redo) {
			this.undoToolStripMenuItem.Enabled = undo;
			this.redoToolStripMenuItem.Enabled = redo;
		}

		private void pointerManagementToolStripMenuItem_Click(object sender, EventArgs e) {
			(new PointerManager()).ShowDialog(this);
		}

		private void statusBarWarningToolStripMenuItem_Click(object sender, EventArgs e) {
			Program.statusBarWarning = !Program.statusBarWarning;
			statusBarWarningToolStripMenuItem.Checked = Program.statusBarWarning;
		}

		public void SetCursor(Program.DrawingMode mode) {
			switch (mode) {
				case Program.DrawingMode.Bucket:
					pictureBox1.Cursor = Cursors.UpArrow;
					break;
				case Program.DrawingMode.Select:
					pictureBox1.Cursor = Cursors.Cross;
					break;
				case Program.DrawingMode.Move:
					pictureBox1.Cursor = Cursors.SizeAll;
					break;
				default:
					pictureBox1.Cursor = Cursors.Default;
					break;
			}
		}

		/// <summary>
		/// Paste follows hasCopied rather than enable, so it stays available after the selection is
		/// dropped.
		/// </summary>
		public void EnableSelectionEdits(bool enable) {
			cutToolStripMenuItem.Enabled = enable;
			copyToolStripMenuItem.Enabled = enable;
			pasteToolStripMenuItem.Enabled = this.hasCopied;
			deleteToolStripMenuItem.Enabled = enable;
		}

		/// <summary>
		/// Moves the selected rectangle out of Program.romMap into a floating block. Corners are
		/// normalised and sizes are inclusive, so tiles 3 to 5 give W = 3.
		/// </summary>
		public void Lift() {
			Program.SaveUndo();
			uint x1 = this.selectX1;
			uint y1 = this.selectY1;
			uint x2 = this.selectX2;
			uint y2 = this.selectY2;
			if (x1 > x2) {
				uint temp = x1;
				x1 = x2;
				x2 = temp;
			}
			if (y1 > y2) {
				uint temp = y1;
				y1 = y2;
				y2 = temp;
			}
			uint W = 1 + x2 - x1;
			uint H = 1 + y2 - y1;
			// Each lifted cell in the field is overwritten with 0xFFFF after its entry is copied
			// into selec.
			Tilemap field = Program.romMap;
			Tilemap selec = new Tilemap(W, H);
			UnsafeBitmap image = new UnsafeBitmap((int)(W << 3), (int)(H << 3));
			// Pixels come from selectVisibleImage, so the floating block keeps the border drawn
			// while selecting. The field is cleared because that bordered image is no longer
			// current.
			UnsafeBitmap imgin = UnsafeBitmap.Encapsulate(this.selectVisibleImage);

			this.selectVisibleImage = null;

			image.LockBitmap();
			imgin.LockBitmap();
			for (uint Y = 0; Y < H; Y++) {
				uint realY = Y + y1;
				uint sourceY = realY << 3;
				uint y = Y << 3;
				for (uint X = 0; X < W; X++) {
					uint realX = X + x1;
					uint sourceX = realX << 3;
					uint x = X << 3;

					// Each tile copies its map entry and then its 64 pixels, unrolled row by row
					// from the source tile at (realX·8, realY·8).
					selec[X, Y] = field[realX, realY];
					field[realX, realY] = 0xFFFF;

					image[x, y] = imgin[sourceX, sourceY];
					image[x + 1, y] = imgin[sourceX + 1, sourceY];
					image[x + 2, y] = imgin[sourceX + 2, sourceY];
					image[x + 3, y] = imgin[sourceX + 3, sourceY];
					image[x + 4, y] = imgin[sourceX + 4, sourceY];
					image[x + 5, y] = imgin[sourceX + 5, sourceY];
					image[x + 6, y] = imgin[sourceX + 6, sourceY];
					image[x + 7, y] = imgin[sourceX + 7, sourceY];
					image[x, y + 1] = imgin[sourceX, sourceY + 1];
					image[x + 1, y + 1] = imgin[sourceX + 1, sourceY + 1];
					image[x + 2, y + 1] = imgin[sourceX + 2, sourceY + 1];
					image[x + 3, y + 1] = imgin[sourceX + 3, sourceY + 1];
					image[x + 4, y + 1] = imgin[sourceX + 4, sourceY + 1];
					image[x + 5, y + 1] = imgin[sourceX + 5, sourceY + 1];
					image[x + 6, y + 1] = imgin[sourceX + 6, sourceY + 1];
					image[x + 7, y + 1] = imgin[sourceX + 7, sourceY + 1];
					image[x, y + 2] = imgin[sourceX, sourceY + 2];
					image[x + 1, y + 2] = imgin[sourceX + 1, sourceY + 2];
					image[x + 2, y + 2] = imgin[sourceX + 2, sourceY + 2];
					image[x + 3, y + 2] = imgin[sourceX + 3, sourceY + 2];
					image[x + 4, y + 2] = imgin[sourceX + 4, sourceY + 2];
					image[x + 5, y + 2] = imgin[sourceX + 5, sourceY + 2];
					image[x + 6, y + 2] = imgin[sourceX + 6, sourceY + 2];
					image[x + 7, y + 2] = imgin[sourceX + 7, sourceY + 2];
					image[x, y + 3] = imgin[sourceX, sourceY + 3];
					image[x + 1, y + 3] = imgin[sourceX + 1, sourceY + 3];
					image[x + 2, y + 3] = imgin[sourceX + 2, sourceY + 3];
					image[x + 3, y + 3] = imgin[sourceX + 3, sourceY + 3];
					image[x + 4, y + 3] = imgin[sourceX + 4, sourceY + 3];
					image[x + 5, y + 3] = imgin[sourceX + 5, sourceY + 3];
					image[x + 6, y + 3] = imgin[sourceX + 6, sourceY + 3];
					image[x + 7, y + 3] = imgin[sourceX + 7, sourceY + 3];
					image[x, y + 4] = imgin[sourceX, sourceY + 4];
					image[x + 1, y + 4] = imgin[sourceX + 1, sourceY + 4];
					image[x + 2, y + 4] = imgin[sourceX + 2, sourceY + 4];
					image[x + 3, y + 4] = imgin[sourceX + 3, sourceY + 4];
					image[x + 4, y + 4] = imgin[sourceX + 4, sourceY + 4];
					image[x + 5, y + 4] = imgin[sourceX + 5, sourceY + 4];
					image[x + 6, y + 4] = imgin[sourceX + 6, sourceY + 4];
					image[x + 7, y + 4] = imgin[sourceX + 7, sourceY + 4];
					image[x, y + 5] = imgin[sourceX, sourceY + 5];
					image[x + 1, y + 5] = imgin[sourceX + 1, sourceY + 5];
					image[x + 2, y + 5] = imgin[sourceX + 2, sourceY + 5];
					image[x + 3, y + 5] = imgin[sourceX + 3, sourceY + 5];
					image[x + 4, y + 5] = imgin[sourceX + 4, sourceY + 5];
					image[x + 5, y + 5] = imgin[sourceX + 5, sourceY + 5];
					image[x + 6, y + 5] = imgin[sourceX + 6, sourceY + 5];
					image[x + 7, y + 5] = imgin[sourceX + 7, sourceY + 5];
					image[x, y + 6] = imgin[sourceX, sourceY + 6];
					image[x + 1, y + 6] = imgin[sourceX + 1, sourceY + 6];
					image[x + 2, y + 6] = imgin[sourceX + 2, sourceY + 6];
					image[x + 3, y + 6] = imgin[sourceX + 3, sourceY + 6];
					image[x + 4, y + 6] = imgin[sourceX + 4, sourceY + 6];
					image[x + 5, y + 6] = imgin[sourceX + 5, sourceY + 6];
					image[x + 6, y + 6] = imgin[sourceX + 6, sourceY + 6];
					image[x + 7, y + 6] = imgin[sourceX + 7, sourceY + 6];
					image[x, y + 7] = imgin[sourceX, sourceY + 7];
					image[x + 1, y + 7] = imgin[sourceX + 1, sourceY + 7];
					image[x + 2, y + 7] = imgin[sourceX + 2, sourceY + 7];
					image[x + 3, y + 7] = imgin[sourceX + 3, sourceY + 7];
					image[x + 4, y + 7] = imgin[sourceX + 4, sourceY + 7];
					image[x + 5, y + 7] = imgin[sourceX + 5, sourceY + 7];
					image[x + 6, y + 7] = imgin[sourceX + 6, sourceY + 7];
					image[x + 7, y + 7] = imgin[sourceX + 7, sourceY + 7];
				}
			}
			imgin.UnlockBitmap();
			image.UnlockBitmap();

			// Re-rendering after the tiles are cleared gives a base image without them, which
			// Hover then draws the block onto.
			this.trueImage = Program.RenderFieldImg();
			this.selectionImage = image;
			this.selectionMap = selec;
			this.selectW = W;
			this.selectH = H;
			this.selectX1 = x1;
			this.selectY1 = y1;
		}

		/// <summary>
		/// Writes the floating block's pixels onto the field image at selectX1/selectY1 through raw
		/// pointers, then shows the result.
		/// </summary>
		public unsafe void Hover() {
			UnsafeBitmap field = UnsafeBitmap.FastCreate(trueImage);
			UnsafeBitmap sel = UnsafeBitmap.Encapsulate(this.selectionImage);
			field.LockBitmap();
			sel.LockBitmap();
			Color* f = field.colorPointer;
			Color* s = sel.colorPointer;
			// SEW is the block's width in pixels and serves as its row stride.
			int SEW = ((int)this.selectW) << 3;
			for (uint Y = 0; Y < this.selectH; Y++) {
				uint y = Y << 3;
				uint Y1 = (Y + this.selectY1) << 3;
				// The field is 0x200 = 512 pixels wide, so pixel row Y1 starts at Y1 × 512. With
				// selectY1 = 2 and Y = 0, f1 = f + 16 × 512.
				Color* f1 = f + (Y1 * 0x200);
				Color* s1 = s + (y * SEW);
				for (uint X = 0; X < this.selectW; X++) {
					uint x = X << 3;
					uint X1 = (X + this.selectX1) << 3;
					Color* pf = f1 + X1;
					Color* ps = s1 + x;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					// Each further pixel row of the tile is one field row (0x200) and one block
					// row (SEW) further on; the offsets 0x200 to 0xe00 cover rows 1 to 7.
					pf = f1 + 0x200 + X1;
					ps = s1 + x + SEW;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					pf = f1 + 0x400 + X1;
					ps = s1 + x + SEW * 2;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					pf = f1 + 0x600 + X1;
					ps = s1 + x + SEW * 3;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					pf = f1 + 0x800 + X1;
					ps = s1 + x + SEW * 4;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					pf = f1 + 0xa00 + X1;
					ps = s1 + x + SEW * 5;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					pf = f1 + 0xc00 + X1;
					ps = s1 + x + SEW * 6;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					pf = f1 + 0xe00 + X1;
					ps = s1 + x + SEW * 7;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
					*pf++ = *ps++;
				}
			}
			sel.UnlockBitmap();
			field.UnlockBitmap();

			this.pictureBox1.Image = field;
		}

		/// <summary>
		/// Writes the floating block back into Program.romMap at its current position, re-renders,
		/// and releases the block's map and image.
		/// </summary>
		public void Flatten() {
			Tilemap field = Program.romMap;
			for (uint y = 0; y < this.selectH; y++) {
				for (uint x = 0; x < this.selectW; x++) {
					field[x + this.selectX1, y + this.selectY1] = this.selectionMap[x, y];
				}
			}
			Program.RenderField();
			this.selectionMap = null;
			this.selectionImage = null;
		}

		/// <summary>
		/// Handles every drawing-mode change. Program.drawMode is updated last, so the checks below
		/// still see the mode being left.
		/// </summary>
		public void ModeChange(Program.DrawingMode m) {
			this.EnableSelectionEdits(m == Program.DrawingMode.Move);
			if (m == Program.DrawingMode.Move) {
				// Entering Move marks the document changed, whether a paste or a lift follows.
				Program.changes = true;
				if (doPasteInstead) {//paste
					this.doPasteInstead = false;
					Program.SaveUndo();
					// Builds the pasted block by rendering the clipboard map and drawing the same
					// two-tone border on its own edges.
					UnsafeBitmap image = new UnsafeBitmap((int)(CselectW << 3), (int)(CselectH << 3));
					Program.RenderTilemap(image, CselectionMap);

					Color white = new Color(255, 255, 255);
					Color black = new Color(0, 0, 0);
					image.LockBitmap();
					for (uint X = 0; X < CselectW; X++) {
						for (uint i = 0; i < 4; i++) {
							image[(X << 3) + i, 0] = white;
							image[(X << 3) + i + 4, 0] = black;
							image[(X << 3) + i, (CselectH << 3) - 1] = black;
							image[(X << 3) + i + 4, (CselectH << 3) - 1] = white;
						}
					}
					for (uint Y = 0; Y < CselectH; Y++) {
						for (uint i = 0; i < 4; i++) {
							image[0, (Y << 3) + i] = black;
							image[0, (Y << 3) + i + 4] = white;
							image[(CselectW << 3) - 1, (Y << 3) + i] = white;
							image[(CselectW << 3) - 1, (Y << 3) + i + 4] = black;
						}
					}
					image.UnlockBitmap();

					this.selectionImage = image;
					// The clone keeps later moves from changing the clipboard. The block appears
					// where it was copied, and X2/Y2 reset to 0 until the next grab.
					this.selectionMap = this.CselectionMap.Clone();
					this.selectW = this.CselectW;
					this.selectH = this.CselectH;
					this.selectX1 = this.CselectX1;
					this.selectY1 = this.CselectY1;
					this.selectX2 = 0;
					this.selectY2 = 0;
					this.Hover();
				} else {
					this.Lift();
				}
			} else {
				// Leaving Move without a pending Delete commits the block. After Delete, or when a
				// selection never became a block, the bordered overlay is dropped instead.
				if (Program.drawMode == Program.DrawingMode.Move && !doDeleteSelection) {
					this.Flatten();
				} else if (this.hasSelection) {
					this.DrawRealField();
					this.hasSelection = false;
				}
				doDeleteSelection = false;
			}
			Program.drawMode = m;
		}

		public void ChangeMode(Program.DrawingMode m) {
			tiles.setDrawingMode(m);
		}

		/// <summary>
		/// Cut copies the selection, then deletes it.
		/// </summary>
		private void cutToolStripMenuItem_Click(object sender, EventArgs e) {
			Copy();
			Delete();
		}

		private void copyToolStripMenuItem_Click(object sender, EventArgs e) {
			Copy();
		}

		private void pasteToolStripMenuItem_Click(object sender, EventArgs e) {
			Paste();
		}

		private void deleteToolStripMenuItem_Click(object sender, EventArgs e) {
			Delete();
		}

		/// <summary>
		/// Switching to Select with the flag set lets ModeChange drop the floating block, so the
		/// tiles removed by Lift stay gone.
		/// </summary>
		public void Delete() {
			this.doDeleteSelection = true;
			tiles.setDrawingMode(Program.DrawingMode.Select);
		}

		/// <summary>
		/// Saves the floating block's position, size and map, and enables Paste.
		/// </summary>
		public void Copy() {
			this.CselectX1 = this.selectX1;
			this.CselectX2 = this.selectX2;
			this.CselectY1 = this.selectY1;
			this.CselectY2 = this.selectY2;
			this.CselectW = this.selectW;
			this.CselectH = this.selectH;
			this.CselectionMap = this.selectionMap;
			this.hasCopied = true;
			this.EnableSelectionEdits(true);
		}

		/// <summary>
		/// Any current floating block is committed first, then Move is re-entered on the paste
		/// path.
		/// </summary>
		public void Paste() {
			if (Program.drawMode == Program.DrawingMode.Move) {
				ChangeMode(Program.DrawingMode.Select);
			}
			this.doPasteInstead = true;
			tiles.setDrawingMode(Program.DrawingMode.Move);
		}
	}
}
