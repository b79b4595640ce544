/*
 * Copies Program.romMap into a new 64 × 64 Tilemap at an offset of X and Y tiles, each between -63
 * and 63. It then swaps the copy in, marks unsaved changes and redraws the field.
 */
using System;
using System.Windows.Forms;
using IXVOTOR.Graphics;

namespace Terra_Stripe {
	/// <summary>
	/// Edit > Shift: moves every cell of the image by whole tiles. Cells moved off the 64 × 64
	/// field are dropped and the cells left behind are unset.
	/// </summary>
	public class Shifter : Form {

		private Label xLabel;
		private NumericUpDown xBox;
		private Label yLabel;
		private NumericUpDown yBox;
		private Button okButton;

		public Shifter() {
			InitializeComponent();
		}

		private void InitializeComponent() {
			this.xLabel = new System.Windows.Forms.Label();
			this.xBox = new System.Windows.Forms.NumericUpDown();
			this.yLabel = new System.Windows.Forms.Label();
			this.yBox = new System.Windows.Forms.NumericUpDown();
			this.okButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// xLabel, xBox
			// 
			this.xLabel.AutoSize = true;
			this.xLabel.Location = new System.Drawing.Point(12, 15);
			this.xLabel.Text = "X:";
			this.xBox.Location = new System.Drawing.Point(32, 12);
			this.xBox.Minimum = new decimal(new int[] { 63, 0, 0, -2147483648 });
			this.xBox.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
			this.xBox.Name = "xBox";
			this.xBox.Size = new System.Drawing.Size(50, 20);
			// 
			// yLabel, yBox
			// 
			this.yLabel.AutoSize = true;
			this.yLabel.Location = new System.Drawing.Point(92, 15);
			this.yLabel.Text = "Y:";
			this.yBox.Location = new System.Drawing.Point(112, 12);
			this.yBox.Minimum = new decimal(new int[] { 63, 0, 0, -2147483648 });
			this.yBox.Maximum = new decimal(new int[] { 63, 0, 0, 0 });
			this.yBox.Name = "yBox";
			this.yBox.Size = new System.Drawing.Size(50, 20);
			// 
			// okButton
			// 
			this.okButton.Location = new System.Drawing.Point(172, 10);
			this.okButton.Name = "okButton";
			this.okButton.Size = new System.Drawing.Size(75, 23);
			this.okButton.Text = "OK";
			this.okButton.Click += new System.EventHandler(this.okButton_Click);
			// 
			// Shifter
			// 
			this.AcceptButton = this.okButton;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(259, 45);
			this.Controls.Add(this.xLabel);
			this.Controls.Add(this.xBox);
			this.Controls.Add(this.yLabel);
			this.Controls.Add(this.yBox);
			this.Controls.Add(this.okButton);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Shift";
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private void okButton_Click(object sender, EventArgs e) {
			int dx = (int)xBox.Value;
			int dy = (int)yBox.Value;
			// Undo is saved before romMap is replaced, so undoing restores the map as it was
			// before the shift.
			Program.SaveUndo();
			Tilemap shifted = new Tilemap(64, 64);
			for (int y = 0; y < 64; y++) {
				for (int x = 0; x < 64; x++) {
					// With dx = 2, source column 62 would land at 64 and is skipped, and target
					// columns 0 and 1 receive nothing.
					if (x + dx >= 0 && x + dx < 64 && y + dy >= 0 && y + dy < 64) {
						shifted[(uint)(x + dx), (uint)(y + dy)] = Program.romMap[(uint)x, (uint)y];
					}
				}
			}
			Program.romMap = shifted;
			Program.changes = true;
			Program.RenderField();
			this.Close();
		}
	}
}
