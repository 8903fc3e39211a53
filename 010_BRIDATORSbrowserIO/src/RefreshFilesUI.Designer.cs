namespace BRIDATOR.Sbrowser.IO
{
    partial class RefreshFilesUI
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.panRefresh = new System.Windows.Forms.Panel();
            this.BtnRefresh = new System.Windows.Forms.Button();
            this.chkSelectAll = new System.Windows.Forms.CheckBox();
            this.ChkLstFiles = new BrightIdeasSoftware.FastObjectListView();
            this.olvFileName = new BrightIdeasSoftware.OLVColumn();
            this.lblListHelpText = new System.Windows.Forms.Label();
            this.panNodata = new System.Windows.Forms.Panel();
            this.lblNoFilesModifiedText = new System.Windows.Forms.Label();
            this.lblLoading = new System.Windows.Forms.Label();
            this.panRefresh.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ChkLstFiles)).BeginInit();
            this.panNodata.SuspendLayout();
            this.SuspendLayout();
            // 
            // panRefresh
            // 
            this.panRefresh.Controls.Add(this.BtnRefresh);
            this.panRefresh.Controls.Add(this.chkSelectAll);
            this.panRefresh.Controls.Add(this.ChkLstFiles);
            this.panRefresh.Controls.Add(this.lblListHelpText);
            this.panRefresh.Location = new System.Drawing.Point(5, 1);
            this.panRefresh.Name = "panRefresh";
            this.panRefresh.Size = new System.Drawing.Size(410, 419);
            this.panRefresh.TabIndex = 14;
            this.panRefresh.Visible = false;
            // 
            // BtnRefresh
            // 
            this.BtnRefresh.Location = new System.Drawing.Point(326, 394);
            this.BtnRefresh.Name = "BtnRefresh";
            this.BtnRefresh.Size = new System.Drawing.Size(75, 23);
            this.BtnRefresh.TabIndex = 18;
            this.BtnRefresh.Text = "Refresh";
            this.BtnRefresh.UseVisualStyleBackColor = true;
            this.BtnRefresh.Click += new System.EventHandler(this.BtnRefresh_Click);
            // 
            // chkSelectAll
            // 
            this.chkSelectAll.AutoSize = true;
            this.chkSelectAll.Location = new System.Drawing.Point(8, 398);
            this.chkSelectAll.Name = "chkSelectAll";
            this.chkSelectAll.Size = new System.Drawing.Size(70, 17);
            this.chkSelectAll.TabIndex = 16;
            this.chkSelectAll.Text = "Select All";
            this.chkSelectAll.UseVisualStyleBackColor = true;
            this.chkSelectAll.CheckedChanged += new System.EventHandler(this.chkSelectAll_CheckedChanged);
            // 
            // ChkLstFiles
            // 
            this.ChkLstFiles.AllColumns.Add(this.olvFileName);
            this.ChkLstFiles.CheckBoxes = true;
            this.ChkLstFiles.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.olvFileName});
            this.ChkLstFiles.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.ChkLstFiles.Location = new System.Drawing.Point(8, 27);
            this.ChkLstFiles.Name = "ChkLstFiles";
            this.ChkLstFiles.ShowGroups = false;
            this.ChkLstFiles.ShowImagesOnSubItems = true;
            this.ChkLstFiles.ShowItemToolTips = true;
            this.ChkLstFiles.Size = new System.Drawing.Size(393, 363);
            this.ChkLstFiles.TabIndex = 15;
            this.ChkLstFiles.UseCompatibleStateImageBehavior = false;
            this.ChkLstFiles.View = System.Windows.Forms.View.Details;
            this.ChkLstFiles.VirtualMode = true;
            // 
            // olvFileName
            // 
            this.olvFileName.AspectName = "FileNames";
            this.olvFileName.Text = "";
            this.olvFileName.Width = 360;
            // 
            // lblListHelpText
            // 
            this.lblListHelpText.AutoSize = true;
            this.lblListHelpText.Location = new System.Drawing.Point(5, 8);
            this.lblListHelpText.Name = "lblListHelpText";
            this.lblListHelpText.Size = new System.Drawing.Size(244, 13);
            this.lblListHelpText.TabIndex = 14;
            this.lblListHelpText.Text = "The files below have been modified or are missing:";
            // 
            // panNodata
            // 
            this.panNodata.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this.panNodata.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panNodata.Controls.Add(this.lblNoFilesModifiedText);
            this.panNodata.Location = new System.Drawing.Point(5, 1);
            this.panNodata.Name = "panNodata";
            this.panNodata.Size = new System.Drawing.Size(410, 419);
            this.panNodata.TabIndex = 19;
            this.panNodata.Visible = false;
            // 
            // lblNoFilesModifiedText
            // 
            this.lblNoFilesModifiedText.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblNoFilesModifiedText.Location = new System.Drawing.Point(-1, -1);
            this.lblNoFilesModifiedText.Name = "lblNoFilesModifiedText";
            this.lblNoFilesModifiedText.Size = new System.Drawing.Size(410, 419);
            this.lblNoFilesModifiedText.TabIndex = 20;
            this.lblNoFilesModifiedText.Text = "You have not modified any data files; all files are in their original state. Ther" +
    "e are no data files to refresh.";
            this.lblNoFilesModifiedText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblLoading
            // 
            this.lblLoading.AutoSize = true;
            this.lblLoading.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblLoading.Location = new System.Drawing.Point(163, 201);
            this.lblLoading.Name = "lblLoading";
            this.lblLoading.Size = new System.Drawing.Size(78, 20);
            this.lblLoading.TabIndex = 20;
            this.lblLoading.Text = "Loading...";
            // 
            // RefreshFilesUI
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(420, 423);
            this.Controls.Add(this.lblLoading);
            this.Controls.Add(this.panNodata);
            this.Controls.Add(this.panRefresh);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RefreshFilesUI";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Refresh Files UI";
            this.TopMost = true;
            this.panRefresh.ResumeLayout(false);
            this.panRefresh.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ChkLstFiles)).EndInit();
            this.panNodata.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Panel panRefresh;
        private System.Windows.Forms.CheckBox chkSelectAll;
        private BrightIdeasSoftware.FastObjectListView ChkLstFiles;
        private BrightIdeasSoftware.OLVColumn olvFileName;
        private System.Windows.Forms.Label lblListHelpText;
        private System.Windows.Forms.Panel panNodata;
        private System.Windows.Forms.Label lblNoFilesModifiedText;
        private System.Windows.Forms.Label lblLoading;
        private System.Windows.Forms.Button BtnRefresh;
    }
}
