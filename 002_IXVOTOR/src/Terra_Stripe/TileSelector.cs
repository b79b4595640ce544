/*
 * A tool window whose tile sheet, preview and option controls write the Program.draw* fields and
 * then ask Program to refresh the picker. DrawTile copies those fields back into the controls. The
 * mode buttons pass the chosen Program.DrawingMode on to the main form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Terra_Stripe {
	/// <summary>
	/// Picks the tile that is drawn and its palette, flips and priority, or the empty tile, and
	/// holds the drawing tools. Every change clears Program.drawCached, since the draw word is
	/// cached.
	/// </summary>
	public class TileSelector : Form {

		private ToolStrip toolStrip1;
		private ToolStripButton penButton;
		private ToolStripButton bucketButton;
		private ToolStripButton selectButton;
		private ToolStripButton moveButton;
		private PictureBox tilesBox;
		private PictureBox tileBox;
		private Label paletteLabel;
		private NumericUpDown paletteBox;
		private CheckBox flipXBox;
		private CheckBox flipYBox;
		private CheckBox priorityBox;
		private CheckBox emptyBox;

		/// <summary>
		/// setDrawingMode checks the button whose index equals (int)mode, so this array must stay
		/// in DrawingMode's order.
		/// </summary>
		private ToolStripButton[] modeButtons;
		/// <summary>
		/// True while DrawTile sets the controls. The change handlers then ignore the events that
		/// setting raises, so values are not written back to Program.
		/// </summary>
		private bool syncing = false;

		public TileSelector() {
			InitializeComponent();
			modeButtons = new ToolStripButton[] { penButton, bucketButton, selectButton, moveButton };
		}

		private void InitializeComponent() {
			this.toolStrip1 = new System.Windows.Forms.ToolStrip();
			this.penButton = new System.Windows.Forms.ToolStripButton();
			this.bucketButton = new System.Windows.Forms.ToolStripButton();
			this.selectButton = new System.Windows.Forms.ToolStripButton();
			this.moveButton = new System.Windows.Forms.ToolStripButton();
			this.tilesBox = new System.Windows.Forms.PictureBox();
			this.tileBox = new System.Windows.Forms.PictureBox();
			this.paletteLabel = new System.Windows.Forms.Label();
			this.paletteBox = new System.Windows.Forms.NumericUpDown();
			this.flipXBox = new System.Windows.Forms.CheckBox();
			this.flipYBox = new System.Windows.Forms.CheckBox();
			this.priorityBox = new System.Windows.Forms.CheckBox();
			this.emptyBox = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// toolStrip1
			// 
			this.toolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
			this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.penButton,
            this.bucketButton,
            this.selectButton,
            this.moveButton});
			this.toolStrip1.Name = "toolStrip1";
			// 
			// penButton
			// 
			this.penButton.Checked = true;
			this.penButton.Image = global::Terra_Stripe.Properties.Resources.pen;
			this.penButton.Text = "Pen";
			this.penButton.Click += new System.EventHandler(this.penButton_Click);
			// 
			// bucketButton
			// 
			this.bucketButton.Image = global::Terra_Stripe.Properties.Resources.bucket;
			this.bucketButton.Text = "Bucket";
			this.bucketButton.Click += new System.EventHandler(this.bucketButton_Click);
			// 
			// selectButton
			// 
			this.selectButton.Image = global::Terra_Stripe.Properties.Resources.select;
			this.selectButton.Text = "Select";
			this.selectButton.Click += new System.EventHandler(this.selectButton_Click);
			// 
			// moveButton
			// 
			this.moveButton.Image = global::Terra_Stripe.Properties.Resources.move;
			this.moveButton.Enabled = false;
			this.moveButton.Text = "Move";
			// 
			// tilesBox
			// 
			this.tilesBox.Location = new System.Drawing.Point(4, 29);
			this.tilesBox.Name = "tilesBox";
			this.tilesBox.Size = new System.Drawing.Size(256, 128);
			this.tilesBox.MouseDown += new System.Windows.Forms.MouseEventHandler(this.tilesBox_MouseDown);
			// 
			// tileBox
			// 
			this.tileBox.Location = new System.Drawing.Point(4, 163);
			this.tileBox.Name = "tileBox";
			this.tileBox.Size = new System.Drawing.Size(16, 16);
			// 
			// paletteLabel
			// 
			this.paletteLabel.AutoSize = true;
			this.paletteLabel.Location = new System.Drawing.Point(28, 165);
			this.paletteLabel.Text = "Palette:";
			// 
			// paletteBox
			// 
			this.paletteBox.Location = new System.Drawing.Point(80, 162);
			this.paletteBox.Maximum = new decimal(new int[] { 7, 0, 0, 0 });
			this.paletteBox.Name = "paletteBox";
			this.paletteBox.Size = new System.Drawing.Size(40, 20);
			this.paletteBox.ValueChanged += new System.EventHandler(this.paletteBox_ValueChanged);
			// 
			// flipXBox
			// 
			this.flipXBox.AutoSize = true;
			this.flipXBox.Location = new System.Drawing.Point(4, 188);
			this.flipXBox.Name = "flipXBox";
			this.flipXBox.Text = "X Flip";
			this.flipXBox.CheckedChanged += new System.EventHandler(this.Option_Changed);
			// 
			// flipYBox
			// 
			this.flipYBox.AutoSize = true;
			this.flipYBox.Location = new System.Drawing.Point(68, 188);
			this.flipYBox.Name = "flipYBox";
			this.flipYBox.Text = "Y Flip";
			this.flipYBox.CheckedChanged += new System.EventHandler(this.Option_Changed);
			// 
			// priorityBox
			// 
			this.priorityBox.AutoSize = true;
			this.priorityBox.Location = new System.Drawing.Point(132, 188);
			this.priorityBox.Name = "priorityBox";
			this.priorityBox.Text = "Priority";
			this.priorityBox.CheckedChanged += new System.EventHandler(this.Option_Changed);
			// 
			// emptyBox
			// 
			this.emptyBox.AutoSize = true;
			this.emptyBox.Location = new System.Drawing.Point(196, 188);
			this.emptyBox.Name = "emptyBox";
			this.emptyBox.Text = "Empty";
			this.emptyBox.CheckedChanged += new System.EventHandler(this.Option_Changed);
			// 
			// TileSelector
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(264, 212);
			this.Controls.Add(this.toolStrip1);
			this.Controls.Add(this.tilesBox);
			this.Controls.Add(this.tileBox);
			this.Controls.Add(this.paletteLabel);
			this.Controls.Add(this.paletteBox);
			this.Controls.Add(this.flipXBox);
			this.Controls.Add(this.flipYBox);
			this.Controls.Add(this.priorityBox);
			this.Controls.Add(this.emptyBox);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.ShowInTaskbar = false;
			this.Text = "Tile Selector";
			this.ControlBox = false;
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.TileSelector_FormClosing);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		public void DrawTiles(Bitmap b) {
			tilesBox.Image = b;
		}

		/// <summary>
		/// Shows the current tile, and its palette, flips and priority as Program holds them, so
		/// a tile taken from the field shows here too.
		/// </summary>
		public void DrawTile(Bitmap b) {
			tileBox.Image = b;
			syncing = true;
			// Program.drawPalette must be 0–7, the box's range, or setting Value throws.
			paletteBox.Value = Program.drawPalette;
			flipXBox.Checked = Program.drawFlipX;
			flipYBox.Checked = Program.drawFlipY;
			priorityBox.Checked = Program.drawPriority;
			emptyBox.Checked = Program.drawEmpty;
			syncing = false;
		}

		/// <summary>
		/// Marks the mode's button and hands the mode to the main form.
		/// </summary>
		public void setDrawingMode(Program.DrawingMode mode) {
			for (int i = 0; i < modeButtons.Length; i++) {
				modeButtons[i].Checked = (i == (int)mode);
			}
			Program.form.ModeChange(mode);
		}

		private void penButton_Click(object sender, EventArgs e) {
			setDrawingMode(Program.DrawingMode.Pen);
		}

		private void bucketButton_Click(object sender, EventArgs e) {
			setDrawingMode(Program.DrawingMode.Bucket);
		}

		private void selectButton_Click(object sender, EventArgs e) {
			setDrawingMode(Program.DrawingMode.Select);
		}

		/// <summary>
		/// The inverse of UpdatePickerTiles' layout: two 16 × 16 grids of 8 × 8 tiles side by side.
		/// </summary>
		private void tilesBox_MouseDown(object sender, MouseEventArgs e) {
			if (e.X >= 0 && e.X < 256 && e.Y >= 0 && e.Y < 128) {
				// Bits 0–3 hold the column within a grid, bits 4–7 the row, and bit 8 which grid.
				// A click at (200, 40) gives column 25 & 0xF = 9, row 5 and grid 1, which makes 9
				// | 0x50 | 0x100 = 0x159.
				Program.drawTile = (ushort)(((e.X >> 3) & 0xF) | ((e.Y >> 3) << 4) | ((e.X >> 7) << 8));
				// Picking a tile from the sheet turns the Empty option off.
				Program.drawEmpty = false;
				Program.drawCached = false;
				Program.UpdatePickerTile();
			}
		}

		private void paletteBox_ValueChanged(object sender, EventArgs e) {
			if (!syncing) {
				Program.drawPalette = (byte)paletteBox.Value;
				Program.drawCached = false;
				Program.UpdatePicker();
			}
		}

		private void Option_Changed(object sender, EventArgs e) {
			if (!syncing) {
				// All four options are read at once, whichever box raised the event.
				Program.drawFlipX = flipXBox.Checked;
				Program.drawFlipY = flipYBox.Checked;
				Program.drawPriority = priorityBox.Checked;
				Program.drawEmpty = emptyBox.Checked;
				Program.drawCached = false;
				Program.UpdatePickerTile();
			}
		}

		private void TileSelector_FormClosing(object sender, FormClosingEventArgs e) {
			// The control box is off, but a user close such as Alt+F4 still arrives here. It only
			// hides the form, which keeps the form's controls and state.
			if (e.CloseReason == CloseReason.UserClosing) {
				e.Cancel = true;
				this.Hide();
			}
		}
	}
}
