/*
 * Fills three lists from Program's image tables. Load, Enter or a double-click in any list calls
 * the Program.LoadImage overload that belongs to the tab in view. Tileset and misc entries pass
 * their list index as the image number. Saved entries pass the dataAddress of the
 * Program.customImages entry at the same index.
 */
using System;
using System.Windows.Forms;

namespace Terra_Stripe {
	/// <summary>
	/// File > Load Image: a tileset image, a misc image or an image saved in the ROM. The dialog
	/// closes once the image is loaded.
	/// </summary>
	public class ImagePicker : Form {

		private TabControl tabControl1;
		private TabPage tilesetPage;
		private TabPage miscPage;
		private TabPage savedPage;
		private ListBox tilesetList;
		private ListBox miscList;
		private ListBox savedList;
		private Button loadButton;
		private Button cancelButton;

		public ImagePicker() {
			InitializeComponent();
			// Tileset t, image i is entry t × 3 + i.
			for (int i = 0; i < Program.imageNames.Length; i++) {
				tilesetList.Items.Add("Tileset " + (i / 3) + " - Image " + (i % 3) + ": " + Program.imageNames[i]);
			}
			// Misc entries are added in array order, so a list index is also the index into
			// Program.miscImageNames.
			miscList.Items.AddRange(Program.miscImageNames);
			foreach (Program.ImageData image in Program.customImages) {
				savedList.Items.Add(image.name + " (" + image.dataAddress + ")");
			}
		}

		private void InitializeComponent() {
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tilesetPage = new System.Windows.Forms.TabPage();
			this.miscPage = new System.Windows.Forms.TabPage();
			this.savedPage = new System.Windows.Forms.TabPage();
			this.tilesetList = new System.Windows.Forms.ListBox();
			this.miscList = new System.Windows.Forms.ListBox();
			this.savedList = new System.Windows.Forms.ListBox();
			this.loadButton = new System.Windows.Forms.Button();
			this.cancelButton = new System.Windows.Forms.Button();
			this.tabControl1.SuspendLayout();
			this.SuspendLayout();
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tilesetPage);
			this.tabControl1.Controls.Add(this.miscPage);
			this.tabControl1.Controls.Add(this.savedPage);
			this.tabControl1.Location = new System.Drawing.Point(8, 8);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.Size = new System.Drawing.Size(384, 300);
			// 
			// tilesetPage
			// 
			this.tilesetPage.Controls.Add(this.tilesetList);
			this.tilesetPage.Text = "Tileset Images";
			// 
			// miscPage
			// 
			this.miscPage.Controls.Add(this.miscList);
			this.miscPage.Text = "Misc Images";
			// 
			// savedPage
			// 
			this.savedPage.Controls.Add(this.savedList);
			this.savedPage.Text = "Saved Images";
			// 
			// tilesetList, miscList, savedList
			// 
			this.tilesetList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tilesetList.Name = "tilesetList";
			this.tilesetList.DoubleClick += new System.EventHandler(this.loadButton_Click);
			this.miscList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.miscList.Name = "miscList";
			this.miscList.DoubleClick += new System.EventHandler(this.loadButton_Click);
			this.savedList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.savedList.Name = "savedList";
			this.savedList.DoubleClick += new System.EventHandler(this.loadButton_Click);
			// 
			// loadButton
			// 
			this.loadButton.Location = new System.Drawing.Point(236, 316);
			this.loadButton.Name = "loadButton";
			this.loadButton.Size = new System.Drawing.Size(75, 23);
			this.loadButton.Text = "Load";
			this.loadButton.Click += new System.EventHandler(this.loadButton_Click);
			// 
			// cancelButton
			// 
			this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelButton.Location = new System.Drawing.Point(317, 316);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new System.Drawing.Size(75, 23);
			this.cancelButton.Text = "Cancel";
			// 
			// ImagePicker
			// 
			this.AcceptButton = this.loadButton;
			this.CancelButton = this.cancelButton;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(400, 348);
			this.Controls.Add(this.tabControl1);
			this.Controls.Add(this.loadButton);
			this.Controls.Add(this.cancelButton);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Load Image";
			this.tabControl1.ResumeLayout(false);
			this.ResumeLayout(false);
		}

		private void loadButton_Click(object sender, EventArgs e) {
			bool loaded = false;
			// Only the tab in view counts. If it has no selection, nothing is loaded and the form
			// stays open.
			if (tabControl1.SelectedTab == tilesetPage && tilesetList.SelectedIndex >= 0) {
				loaded = Program.LoadImage(Program.ImageType.TilesetImage, (uint)tilesetList.SelectedIndex);
			} else if (tabControl1.SelectedTab == miscPage && miscList.SelectedIndex >= 0) {
				loaded = Program.LoadImage(Program.ImageType.MiscImage, (uint)miscList.SelectedIndex);
			} else if (tabControl1.SelectedTab == savedPage && savedList.SelectedIndex >= 0) {
				// The index matches customImages because the constructor filled savedList from
				// that list in order.
				loaded = Program.LoadImage(Program.customImages[savedList.SelectedIndex].dataAddress);
			}
			if (loaded) {
				this.Close();
			}
		}
	}
}
