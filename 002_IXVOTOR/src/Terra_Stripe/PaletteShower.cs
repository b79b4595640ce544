/*
 * A tool window that shows the palette bitmap passed in through DrawPalette.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Terra_Stripe {
	/// <summary>
	/// Shows the current palette. Closing the window hides it through the main form, so View >
	/// Show Palette stays in step.
	/// </summary>
	public class PaletteShower : Form {

		private PictureBox paletteBox;

		public PaletteShower() {
			InitializeComponent();
		}

		private void InitializeComponent() {
			this.paletteBox = new System.Windows.Forms.PictureBox();
			this.SuspendLayout();
			// 
			// paletteBox
			// 
			this.paletteBox.Location = new System.Drawing.Point(0, 0);
			this.paletteBox.Name = "paletteBox";
			this.paletteBox.Size = new System.Drawing.Size(256, 32);
			// 
			// PaletteShower
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(256, 32);
			this.Controls.Add(this.paletteBox);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.ShowInTaskbar = false;
			this.Text = "Palette";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PaletteShower_FormClosing);
			this.ResumeLayout(false);
		}

		public void DrawPalette(Bitmap b) {
			paletteBox.Image = b;
		}

		private void PaletteShower_FormClosing(object sender, FormClosingEventArgs e) {
			// Only closes by the user are cancelled, so the form survives to be shown again.
			// Closes by the application or by Windows go through.
			if (e.CloseReason == CloseReason.UserClosing) {
				e.Cancel = true;
				Program.form.PalShower(false);
			}
		}
	}
}
