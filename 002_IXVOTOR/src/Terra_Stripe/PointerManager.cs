/*
 * Lists each Program.customImages entry with its name, its address and whether a pointer table
 * references it, and deletes the selected entry through Program.DeleteImage. After every confirmed
 * delete attempt, ReadList rebuilds the rows from customImages, so row indices stay equal to
 * indices in that list.
 */
using System;
using System.Windows.Forms;
using IXVOTOR.Exceptions;

namespace Terra_Stripe {
	/// <summary>
	/// File > Image Deleter: the images saved in the ROM, and deleting one of them.
	/// </summary>
	public class PointerManager : Form {

		private ListView imageList;
		private Button deleteButton;
		private Button closeButton;

		public PointerManager() {
			InitializeComponent();
			ReadList();
		}

		private void InitializeComponent() {
			this.imageList = new System.Windows.Forms.ListView();
			this.deleteButton = new System.Windows.Forms.Button();
			this.closeButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// imageList
			// 
			this.imageList.Columns.Add("Name", 180);
			this.imageList.Columns.Add("Address", 80);
			this.imageList.Columns.Add("Used", 50);
			this.imageList.FullRowSelect = true;
			this.imageList.HideSelection = false;
			this.imageList.Location = new System.Drawing.Point(8, 8);
			this.imageList.MultiSelect = false;
			this.imageList.Name = "imageList";
			this.imageList.Size = new System.Drawing.Size(334, 200);
			this.imageList.View = System.Windows.Forms.View.Details;
			// 
			// deleteButton
			// 
			this.deleteButton.Image = global::Terra_Stripe.Properties.Resources.DeleteHS;
			this.deleteButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.deleteButton.Location = new System.Drawing.Point(186, 216);
			this.deleteButton.Name = "deleteButton";
			this.deleteButton.Size = new System.Drawing.Size(75, 23);
			this.deleteButton.Text = "Delete";
			this.deleteButton.Click += new System.EventHandler(this.deleteButton_Click);
			// 
			// closeButton
			// 
			this.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.closeButton.Location = new System.Drawing.Point(267, 216);
			this.closeButton.Name = "closeButton";
			this.closeButton.Size = new System.Drawing.Size(75, 23);
			this.closeButton.Text = "Close";
			// 
			// PointerManager
			// 
			this.CancelButton = this.closeButton;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(350, 248);
			this.Controls.Add(this.imageList);
			this.Controls.Add(this.deleteButton);
			this.Controls.Add(this.closeButton);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Image Deleter";
			this.ResumeLayout(false);
		}

		private void ReadList() {
			imageList.Items.Clear();
			foreach (Program.ImageData image in Program.customImages) {
				imageList.Items.Add(new ListViewItem(new string[] { image.name, image.dataAddress.ToString(), image.referenced ? "Yes" : "No" }));
			}
		}

		/// <summary>
		/// Asks first, saying so when a pointer table still uses the image.
		/// </summary>
		private void deleteButton_Click(object sender, EventArgs e) {
			if (imageList.SelectedIndices.Count == 0) {
				return;
			}
			// MultiSelect is off, so this is the one selected row, and it is also the index into
			// customImages.
			int i = imageList.SelectedIndices[0];
			Program.ImageData image = Program.customImages[i];
			string question = "Do you really want to delete the image \"" + image.name + "\"?";
			if (image.referenced) {
				question += "\nIt is still used by a pointer table.";
			}
			if (MessageBox.Show(question, "Confirm", MessageBoxButtons.YesNo) != DialogResult.Yes) {
				return;
			}
			// A StringException is shown and the list is still refreshed. Other exceptions are not
			// caught here.
			try {
				Program.DeleteImage(i);
			} catch (StringException se) {
				MessageBox.Show(se.Message, "Error!");
			}
			ReadList();
		}
	}
}
