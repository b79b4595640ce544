/*
 * Prefills the name from Program.pointedImageName and passes Program.romName, the name and the
 * repoint choice to Program.SaveImage. If that returns false the form stays open, so the user can
 * change the name and try again.
 */
using System;
using System.Windows.Forms;

namespace Terra_Stripe {
	/// <summary>
	/// File > Save Image: the image's name and whether the pointer of the loaded image is moved
	/// to the saved copy. SaveImage shows its own errors; the dialog closes once it has saved.
	/// </summary>
	public class ImageName : Form {

		private Label nameLabel;
		private TextBox nameBox;
		private CheckBox repointBox;
		private Button saveButton;
		private Button cancelButton;

		public ImageName() {
			InitializeComponent();
			nameBox.Text = Program.pointedImageName;
			// Repoint is ticked and enabled only when Program.RepointPossible holds, so the user
			// cannot tick it otherwise.
			repointBox.Checked = Program.RepointPossible();
			repointBox.Enabled = Program.RepointPossible();
		}

		private void InitializeComponent() {
			this.nameLabel = new System.Windows.Forms.Label();
			this.nameBox = new System.Windows.Forms.TextBox();
			this.repointBox = new System.Windows.Forms.CheckBox();
			this.saveButton = new System.Windows.Forms.Button();
			this.cancelButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// nameLabel
			// 
			this.nameLabel.AutoSize = true;
			this.nameLabel.Location = new System.Drawing.Point(12, 15);
			this.nameLabel.Text = "Name:";
			// 
			// nameBox
			// 
			this.nameBox.Location = new System.Drawing.Point(60, 12);
			this.nameBox.Name = "nameBox";
			this.nameBox.Size = new System.Drawing.Size(250, 20);
			// 
			// repointBox
			// 
			this.repointBox.AutoSize = true;
			this.repointBox.Location = new System.Drawing.Point(60, 40);
			this.repointBox.Name = "repointBox";
			this.repointBox.Text = "Repoint";
			// 
			// saveButton
			// 
			this.saveButton.Location = new System.Drawing.Point(154, 66);
			this.saveButton.Name = "saveButton";
			this.saveButton.Size = new System.Drawing.Size(75, 23);
			this.saveButton.Text = "Save";
			this.saveButton.Click += new System.EventHandler(this.saveButton_Click);
			// 
			// cancelButton
			// 
			this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelButton.Location = new System.Drawing.Point(235, 66);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new System.Drawing.Size(75, 23);
			this.cancelButton.Text = "Cancel";
			// 
			// ImageName
			// 
			this.AcceptButton = this.saveButton;
			this.CancelButton = this.cancelButton;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(322, 100);
			this.Controls.Add(this.nameLabel);
			this.Controls.Add(this.nameBox);
			this.Controls.Add(this.repointBox);
			this.Controls.Add(this.saveButton);
			this.Controls.Add(this.cancelButton);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Save Image";
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private void saveButton_Click(object sender, EventArgs e) {
			if (Program.SaveImage(Program.romName, nameBox.Text, repointBox.Checked)) {
				this.Close();
			}
		}
	}
}
