/*
 * Reads a byte count typed in hex and reports the ROM offset that FreeSpace.Find returns for it,
 * shown as a SnesAddress built with true as its first argument.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using IXVOTOR.File;
using IXVOTOR.SMW;

namespace Terra_Stripe {
	/// <summary>
	/// File > Free Space (debug mode): where the ROM has room for a given number of bytes.
	/// </summary>
	public class FreeSpaceFinder : Form {

		private FreeSpace free;
		private Label sizeLabel;
		private TextBox sizeBox;
		private Button findButton;
		private Label resultLabel;

		public FreeSpaceFinder(FreeSpace free) {
			this.free = free;
			InitializeComponent();
		}

		private void InitializeComponent() {
			this.sizeLabel = new System.Windows.Forms.Label();
			this.sizeBox = new System.Windows.Forms.TextBox();
			this.findButton = new System.Windows.Forms.Button();
			this.resultLabel = new System.Windows.Forms.Label();
			this.SuspendLayout();
			// 
			// sizeLabel
			// 
			this.sizeLabel.AutoSize = true;
			this.sizeLabel.Location = new System.Drawing.Point(12, 15);
			this.sizeLabel.Text = "Size (hex):";
			// 
			// sizeBox
			// 
			this.sizeBox.Location = new System.Drawing.Point(80, 12);
			this.sizeBox.Name = "sizeBox";
			this.sizeBox.Size = new System.Drawing.Size(80, 20);
			// 
			// findButton
			// 
			this.findButton.Location = new System.Drawing.Point(170, 10);
			this.findButton.Name = "findButton";
			this.findButton.Size = new System.Drawing.Size(75, 23);
			this.findButton.Text = "Find";
			this.findButton.Click += new System.EventHandler(this.findButton_Click);
			// 
			// resultLabel
			// 
			this.resultLabel.Location = new System.Drawing.Point(12, 42);
			this.resultLabel.Name = "resultLabel";
			this.resultLabel.Size = new System.Drawing.Size(233, 20);
			// 
			// FreeSpaceFinder
			// 
			this.AcceptButton = this.findButton;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(257, 70);
			this.Controls.Add(this.sizeLabel);
			this.Controls.Add(this.sizeBox);
			this.Controls.Add(this.findButton);
			this.Controls.Add(this.resultLabel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Free Space";
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private void findButton_Click(object sender, EventArgs e) {
			uint size;
			// Hex digits only, with no 0x prefix: "1A0" parses as 416, while "0x1A0", empty text
			// or a value above FFFFFFFF shows the prompt.
			if (!uint.TryParse(sizeBox.Text, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out size)) {
				resultLabel.Text = "Enter the size in hex bytes.";
				return;
			}
			try {
				resultLabel.Text = "Free space at " + new SnesAddress(true, free.Find(size)) + ".";
			} catch {
				resultLabel.Text = "Nothing that big is free.";
			}
		}
	}
}
