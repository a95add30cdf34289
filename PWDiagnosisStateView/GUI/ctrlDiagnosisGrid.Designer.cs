using System;
using System.Windows.Forms;
using System.Drawing;
using PWID;
using System.Text;
using C1.Win.C1FlexGrid;

namespace PWDiagnosisStateView.GUI
{
    public partial class ctrlDiagnosisGrid : PWUtil4.ctrlPWBase
    {
        private delegate void EditNodeDelegate(int row);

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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlDiagnosisGrid));
            this.mGridDiagnosisState = new C1FlexGrid();
            this.mImageListStatus = new System.Windows.Forms.ImageList(this.components);
            this.mPanelFilter = new System.Windows.Forms.Panel();
            this.mPictureBoxPassive = new System.Windows.Forms.PictureBox();
            this.mPictureBoxNotSupported = new System.Windows.Forms.PictureBox();
            this.mPictureBoxCheckFunction = new System.Windows.Forms.PictureBox();
            this.mPictureBoxOutOfSpec = new System.Windows.Forms.PictureBox();
            this.mPictureBoxFailure = new System.Windows.Forms.PictureBox();
            this.mPictureBoxMaintenanceRequired = new System.Windows.Forms.PictureBox();
            this.mPictureBoxActive = new System.Windows.Forms.PictureBox();
            this.mButtonResetFilter = new System.Windows.Forms.Button();
            this.mCheckBoxPassive = new System.Windows.Forms.CheckBox();
            this.mCheckBoxCheckFunction = new System.Windows.Forms.CheckBox();
            this.mCheckBoxOutOfSpec = new System.Windows.Forms.CheckBox();
            this.mCheckBoxFailure = new System.Windows.Forms.CheckBox();
            this.mCheckBoxMaintenance = new System.Windows.Forms.CheckBox();
            this.mCheckBoxActive = new System.Windows.Forms.CheckBox();
            this.mCheckBoxNotSupported = new System.Windows.Forms.CheckBox();
            this.mDateTimePickerFrom = new System.Windows.Forms.DateTimePicker();
            this.mLabelStatus = new System.Windows.Forms.Label();
            this.mLabelFrom = new System.Windows.Forms.Label();
            this.mDateTimePickerTo = new System.Windows.Forms.DateTimePicker();
            this.mLabelTo = new System.Windows.Forms.Label();
            this.mCheckBoxShowLastState = new System.Windows.Forms.CheckBox();
            this.mLabelDeviceTag = new System.Windows.Forms.Label();
            this.mButtonPerformFiltering = new System.Windows.Forms.Button();
            this.mTextBoxEnterDeviceName = new System.Windows.Forms.TextBox();
            this.mPanalMain = new System.Windows.Forms.Panel();
            this.mPanelGrid = new System.Windows.Forms.Panel();
            ((System.ComponentModel.ISupportInitialize)(this.mGridDiagnosisState)).BeginInit();
            this.mPanelFilter.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxPassive)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxNotSupported)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxCheckFunction)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxOutOfSpec)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxFailure)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxMaintenanceRequired)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxActive)).BeginInit();
            this.mPanalMain.SuspendLayout();
            this.mPanelGrid.SuspendLayout();
            this.SuspendLayout();
            // 
            // mGridDiagnosisState
            // 
            this.mGridDiagnosisState.AllowEditing = false;
            this.mGridDiagnosisState.AutoClipboard = true;
            this.mGridDiagnosisState.ColumnInfo = resources.GetString("mGridDiagnosisState.ColumnInfo");
            this.mGridDiagnosisState.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mGridDiagnosisState.ExtendLastCol = true;
            this.mGridDiagnosisState.FocusRect = FocusRectEnum.None;
            this.mGridDiagnosisState.Location = new System.Drawing.Point(0, 0);
            this.mGridDiagnosisState.Name = "mGridDiagnosisState";
            this.mGridDiagnosisState.Rows.Count = 1;
            this.mGridDiagnosisState.Rows.DefaultSize = 17;
            this.mGridDiagnosisState.SelectionMode = SelectionModeEnum.Row;
            this.mGridDiagnosisState.ShowCellLabels = false;
            this.mGridDiagnosisState.Size = new System.Drawing.Size(566, 131);
            this.mGridDiagnosisState.StyleInfo = resources.GetString("mGridDiagnosisState.StyleInfo");
            this.mGridDiagnosisState.TabIndex = 3;
            this.mGridDiagnosisState.MouseDown += new System.Windows.Forms.MouseEventHandler(this.mGridDiagnosisState_MouseDown);
            this.mGridDiagnosisState.AfterSort += new SortColEventHandler(this.mGridDiagnosisState_AfterSort);
            this.mGridDiagnosisState.MouseMove += new System.Windows.Forms.MouseEventHandler(this.mGridDiagnosisState_MouseMove);
            this.mGridDiagnosisState.BeforeSort += new SortColEventHandler(this.mGridDiagnosisState_BeforeSort);
            // 
            // mImageListStatus
            // 
            this.mImageListStatus.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("mImageListStatus.ImageStream")));
            this.mImageListStatus.TransparentColor = System.Drawing.Color.Transparent;
            this.mImageListStatus.Images.SetKeyName(0, "0");
            this.mImageListStatus.Images.SetKeyName(1, "1");
            this.mImageListStatus.Images.SetKeyName(2, "3");
            this.mImageListStatus.Images.SetKeyName(3, "4");
            this.mImageListStatus.Images.SetKeyName(4, "7");
            this.mImageListStatus.Images.SetKeyName(5, "254");
            this.mImageListStatus.Images.SetKeyName(6, "255");
            // 
            // mPanelFilter
            // 
            this.mPanelFilter.Controls.Add(this.mPictureBoxPassive);
            this.mPanelFilter.Controls.Add(this.mPictureBoxNotSupported);
            this.mPanelFilter.Controls.Add(this.mPictureBoxCheckFunction);
            this.mPanelFilter.Controls.Add(this.mPictureBoxOutOfSpec);
            this.mPanelFilter.Controls.Add(this.mPictureBoxFailure);
            this.mPanelFilter.Controls.Add(this.mPictureBoxMaintenanceRequired);
            this.mPanelFilter.Controls.Add(this.mPictureBoxActive);
            this.mPanelFilter.Controls.Add(this.mButtonResetFilter);
            this.mPanelFilter.Controls.Add(this.mCheckBoxPassive);
            this.mPanelFilter.Controls.Add(this.mCheckBoxCheckFunction);
            this.mPanelFilter.Controls.Add(this.mCheckBoxOutOfSpec);
            this.mPanelFilter.Controls.Add(this.mCheckBoxFailure);
            this.mPanelFilter.Controls.Add(this.mCheckBoxMaintenance);
            this.mPanelFilter.Controls.Add(this.mCheckBoxActive);
            this.mPanelFilter.Controls.Add(this.mCheckBoxNotSupported);
            this.mPanelFilter.Controls.Add(this.mDateTimePickerFrom);
            this.mPanelFilter.Controls.Add(this.mLabelStatus);
            this.mPanelFilter.Controls.Add(this.mLabelFrom);
            this.mPanelFilter.Controls.Add(this.mDateTimePickerTo);
            this.mPanelFilter.Controls.Add(this.mLabelTo);
            this.mPanelFilter.Controls.Add(this.mCheckBoxShowLastState);
            this.mPanelFilter.Controls.Add(this.mLabelDeviceTag);
            this.mPanelFilter.Controls.Add(this.mButtonPerformFiltering);
            this.mPanelFilter.Controls.Add(this.mTextBoxEnterDeviceName);
            this.mPanelFilter.Dock = System.Windows.Forms.DockStyle.Top;
            this.mPanelFilter.Location = new System.Drawing.Point(0, 0);
            this.mPanelFilter.Name = "mPanelFilter";
            this.mPanelFilter.Size = new System.Drawing.Size(566, 102);
            this.mPanelFilter.TabIndex = 5;
            // 
            // mPictureBoxPassive
            // 
            this.mPictureBoxPassive.Location = new System.Drawing.Point(236, 2);
            this.mPictureBoxPassive.Name = "mPictureBoxPassive";
            this.mPictureBoxPassive.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxPassive.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxPassive.TabIndex = 37;
            this.mPictureBoxPassive.TabStop = false;
            this.mPictureBoxPassive.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mPictureBoxNotSupported
            // 
            this.mPictureBoxNotSupported.Location = new System.Drawing.Point(208, 2);
            this.mPictureBoxNotSupported.Name = "mPictureBoxNotSupported";
            this.mPictureBoxNotSupported.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxNotSupported.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxNotSupported.TabIndex = 36;
            this.mPictureBoxNotSupported.TabStop = false;
            this.mPictureBoxNotSupported.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mPictureBoxCheckFunction
            // 
            this.mPictureBoxCheckFunction.Location = new System.Drawing.Point(180, 2);
            this.mPictureBoxCheckFunction.Name = "mPictureBoxCheckFunction";
            this.mPictureBoxCheckFunction.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxCheckFunction.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxCheckFunction.TabIndex = 35;
            this.mPictureBoxCheckFunction.TabStop = false;
            this.mPictureBoxCheckFunction.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mPictureBoxOutOfSpec
            // 
            this.mPictureBoxOutOfSpec.Location = new System.Drawing.Point(152, 2);
            this.mPictureBoxOutOfSpec.Name = "mPictureBoxOutOfSpec";
            this.mPictureBoxOutOfSpec.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxOutOfSpec.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxOutOfSpec.TabIndex = 34;
            this.mPictureBoxOutOfSpec.TabStop = false;
            this.mPictureBoxOutOfSpec.Click += new System.EventHandler(this.mPictureBoxOutOfSpec_Click);
            this.mPictureBoxOutOfSpec.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mPictureBoxFailure
            // 
            this.mPictureBoxFailure.Location = new System.Drawing.Point(124, 2);
            this.mPictureBoxFailure.Name = "mPictureBoxFailure";
            this.mPictureBoxFailure.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxFailure.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxFailure.TabIndex = 33;
            this.mPictureBoxFailure.TabStop = false;
            this.mPictureBoxFailure.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mPictureBoxMaintenanceRequired
            // 
            this.mPictureBoxMaintenanceRequired.Location = new System.Drawing.Point(96, 2);
            this.mPictureBoxMaintenanceRequired.Name = "mPictureBoxMaintenanceRequired";
            this.mPictureBoxMaintenanceRequired.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxMaintenanceRequired.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxMaintenanceRequired.TabIndex = 32;
            this.mPictureBoxMaintenanceRequired.TabStop = false;
            this.mPictureBoxMaintenanceRequired.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mPictureBoxActive
            // 
            this.mPictureBoxActive.Location = new System.Drawing.Point(68, 2);
            this.mPictureBoxActive.Name = "mPictureBoxActive";
            this.mPictureBoxActive.Size = new System.Drawing.Size(18, 18);
            this.mPictureBoxActive.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.mPictureBoxActive.TabIndex = 31;
            this.mPictureBoxActive.TabStop = false;
            this.mPictureBoxActive.MouseHover += new System.EventHandler(this.OnStatePictureBoxesMouseHover);
            // 
            // mButtonResetFilter
            // 
            this.mButtonResetFilter.Location = new System.Drawing.Point(274, 76);
            this.mButtonResetFilter.Name = "mButtonResetFilter";
            this.mButtonResetFilter.Size = new System.Drawing.Size(182, 22);
            this.mButtonResetFilter.TabIndex = 30;
            this.mButtonResetFilter.Text = "Reset filter";
            this.mButtonResetFilter.UseVisualStyleBackColor = true;
            this.mButtonResetFilter.Click += new System.EventHandler(this.mButtonResetFilter_Click);
            // 
            // mCheckBoxPassive
            // 
            this.mCheckBoxPassive.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxPassive.Checked = true;
            this.mCheckBoxPassive.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxPassive.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.mCheckBoxPassive.ImageIndex = 5;
            this.mCheckBoxPassive.Location = new System.Drawing.Point(236, 23);
            this.mCheckBoxPassive.Name = "mCheckBoxPassive";
            this.mCheckBoxPassive.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxPassive.TabIndex = 23;
            this.mCheckBoxPassive.UseVisualStyleBackColor = true;
            this.mCheckBoxPassive.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mCheckBoxCheckFunction
            // 
            this.mCheckBoxCheckFunction.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxCheckFunction.Checked = true;
            this.mCheckBoxCheckFunction.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxCheckFunction.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.mCheckBoxCheckFunction.ImageIndex = 4;
            this.mCheckBoxCheckFunction.Location = new System.Drawing.Point(180, 23);
            this.mCheckBoxCheckFunction.Name = "mCheckBoxCheckFunction";
            this.mCheckBoxCheckFunction.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxCheckFunction.TabIndex = 22;
            this.mCheckBoxCheckFunction.UseVisualStyleBackColor = true;
            this.mCheckBoxCheckFunction.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mCheckBoxOutOfSpec
            // 
            this.mCheckBoxOutOfSpec.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxOutOfSpec.Checked = true;
            this.mCheckBoxOutOfSpec.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxOutOfSpec.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.mCheckBoxOutOfSpec.ImageIndex = 3;
            this.mCheckBoxOutOfSpec.Location = new System.Drawing.Point(152, 23);
            this.mCheckBoxOutOfSpec.Name = "mCheckBoxOutOfSpec";
            this.mCheckBoxOutOfSpec.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxOutOfSpec.TabIndex = 21;
            this.mCheckBoxOutOfSpec.UseVisualStyleBackColor = true;
            this.mCheckBoxOutOfSpec.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mCheckBoxFailure
            // 
            this.mCheckBoxFailure.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxFailure.Checked = true;
            this.mCheckBoxFailure.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxFailure.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.mCheckBoxFailure.ImageIndex = 2;
            this.mCheckBoxFailure.Location = new System.Drawing.Point(124, 23);
            this.mCheckBoxFailure.Name = "mCheckBoxFailure";
            this.mCheckBoxFailure.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxFailure.TabIndex = 20;
            this.mCheckBoxFailure.UseVisualStyleBackColor = true;
            this.mCheckBoxFailure.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mCheckBoxMaintenance
            // 
            this.mCheckBoxMaintenance.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxMaintenance.Checked = true;
            this.mCheckBoxMaintenance.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxMaintenance.ImageIndex = 1;
            this.mCheckBoxMaintenance.Location = new System.Drawing.Point(96, 23);
            this.mCheckBoxMaintenance.Name = "mCheckBoxMaintenance";
            this.mCheckBoxMaintenance.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxMaintenance.TabIndex = 19;
            this.mCheckBoxMaintenance.UseVisualStyleBackColor = true;
            this.mCheckBoxMaintenance.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mCheckBoxActive
            // 
            this.mCheckBoxActive.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxActive.Checked = true;
            this.mCheckBoxActive.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxActive.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.mCheckBoxActive.ImageIndex = 0;
            this.mCheckBoxActive.Location = new System.Drawing.Point(68, 23);
            this.mCheckBoxActive.Name = "mCheckBoxActive";
            this.mCheckBoxActive.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxActive.TabIndex = 18;
            this.mCheckBoxActive.UseVisualStyleBackColor = true;
            this.mCheckBoxActive.CheckedChanged += new System.EventHandler(this.mCheckBoxActive_CheckedChanged);
            this.mCheckBoxActive.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mCheckBoxNotSupported
            // 
            this.mCheckBoxNotSupported.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.mCheckBoxNotSupported.Checked = true;
            this.mCheckBoxNotSupported.CheckState = System.Windows.Forms.CheckState.Checked;
            this.mCheckBoxNotSupported.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.mCheckBoxNotSupported.ImageIndex = 6;
            this.mCheckBoxNotSupported.Location = new System.Drawing.Point(209, 23);
            this.mCheckBoxNotSupported.Name = "mCheckBoxNotSupported";
            this.mCheckBoxNotSupported.Size = new System.Drawing.Size(18, 18);
            this.mCheckBoxNotSupported.TabIndex = 17;
            this.mCheckBoxNotSupported.UseVisualStyleBackColor = true;
            this.mCheckBoxNotSupported.MouseHover += new System.EventHandler(this.OnStateCheckBoxesMouseHover);
            // 
            // mDateTimePickerFrom
            // 
            this.mDateTimePickerFrom.Checked = false;
            this.mDateTimePickerFrom.CustomFormat = "dd.MM.yyyy HH:mm:ss";
            this.mDateTimePickerFrom.Format = DateTimePickerFormat.Custom;
            this.mDateTimePickerFrom.Location = new System.Drawing.Point(307, 22);
            this.mDateTimePickerFrom.Name = "mDateTimePickerFrom";
            this.mDateTimePickerFrom.ShowCheckBox = true;
            this.mDateTimePickerFrom.ShowUpDown = true;
            this.mDateTimePickerFrom.Size = new System.Drawing.Size(149, 20);
            this.mDateTimePickerFrom.TabIndex = 7;
            // 
            // mLabelStatus
            // 
            this.mLabelStatus.AutoSize = true;
            this.mLabelStatus.Location = new System.Drawing.Point(3, 10);
            this.mLabelStatus.Name = "mLabelStatus";
            this.mLabelStatus.Size = new System.Drawing.Size(37, 13);
            this.mLabelStatus.TabIndex = 16;
            this.mLabelStatus.Text = "Status";
            this.mLabelStatus.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // mLabelFrom
            // 
            this.mLabelFrom.AutoSize = true;
            this.mLabelFrom.Location = new System.Drawing.Point(271, 26);
            this.mLabelFrom.MinimumSize = new System.Drawing.Size(30, 13);
            this.mLabelFrom.Name = "mLabelFrom";
            this.mLabelFrom.Size = new System.Drawing.Size(30, 13);
            this.mLabelFrom.TabIndex = 9;
            this.mLabelFrom.Text = "From";
            this.mLabelFrom.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // mDateTimePickerTo
            // 
            this.mDateTimePickerTo.Checked = false;
            this.mDateTimePickerTo.CustomFormat = "dd.MM.yyyy HH:mm:ss";
            this.mDateTimePickerTo.Format = DateTimePickerFormat.Custom;
            this.mDateTimePickerTo.Location = new System.Drawing.Point(307, 50);
            this.mDateTimePickerTo.Name = "mDateTimePickerTo";
            this.mDateTimePickerTo.ShowCheckBox = true;
            this.mDateTimePickerTo.ShowUpDown = true;
            this.mDateTimePickerTo.Size = new System.Drawing.Size(149, 20);
            this.mDateTimePickerTo.TabIndex = 8;
            // 
            // mLabelTo
            // 
            this.mLabelTo.AutoSize = true;
            this.mLabelTo.Location = new System.Drawing.Point(271, 54);
            this.mLabelTo.MinimumSize = new System.Drawing.Size(30, 13);
            this.mLabelTo.Name = "mLabelTo";
            this.mLabelTo.Size = new System.Drawing.Size(30, 13);
            this.mLabelTo.TabIndex = 10;
            this.mLabelTo.Text = "To";
            this.mLabelTo.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // mCheckBoxShowLastState
            // 
            this.mCheckBoxShowLastState.AutoSize = true;
            this.mCheckBoxShowLastState.Location = new System.Drawing.Point(274, 3);
            this.mCheckBoxShowLastState.Name = "mCheckBoxShowLastState";
            this.mCheckBoxShowLastState.Size = new System.Drawing.Size(120, 17);
            this.mCheckBoxShowLastState.TabIndex = 4;
            this.mCheckBoxShowLastState.Text = "Show only last state";
            this.mCheckBoxShowLastState.UseVisualStyleBackColor = true;
            // 
            // mLabelDeviceTag
            // 
            this.mLabelDeviceTag.AutoSize = true;
            this.mLabelDeviceTag.Location = new System.Drawing.Point(3, 52);
            this.mLabelDeviceTag.Name = "mLabelDeviceTag";
            this.mLabelDeviceTag.Size = new System.Drawing.Size(59, 13);
            this.mLabelDeviceTag.TabIndex = 13;
            this.mLabelDeviceTag.Text = "Device tag";
            this.mLabelDeviceTag.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // mButtonPerformFiltering
            // 
            this.mButtonPerformFiltering.Location = new System.Drawing.Point(6, 76);
            this.mButtonPerformFiltering.Name = "mButtonPerformFiltering";
            this.mButtonPerformFiltering.Size = new System.Drawing.Size(248, 22);
            this.mButtonPerformFiltering.TabIndex = 11;
            this.mButtonPerformFiltering.Text = "Perform filter";
            this.mButtonPerformFiltering.UseVisualStyleBackColor = true;
            this.mButtonPerformFiltering.Click += new System.EventHandler(this.mButtonPerformFiltering_Click);
            // 
            // mTextBoxEnterDeviceName
            // 
            this.mTextBoxEnterDeviceName.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.mTextBoxEnterDeviceName.Location = new System.Drawing.Point(68, 49);
            this.mTextBoxEnterDeviceName.Name = "mTextBoxEnterDeviceName";
            this.mTextBoxEnterDeviceName.Size = new System.Drawing.Size(186, 20);
            this.mTextBoxEnterDeviceName.TabIndex = 6;
            // 
            // mPanalMain
            // 
            this.mPanalMain.Controls.Add(this.mPanelGrid);
            this.mPanalMain.Controls.Add(this.mPanelFilter);
            this.mPanalMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mPanalMain.Location = new System.Drawing.Point(0, 0);
            this.mPanalMain.Name = "mPanalMain";
            this.mPanalMain.Size = new System.Drawing.Size(566, 233);
            this.mPanalMain.TabIndex = 6;
            // 
            // mPanelGrid
            // 
            this.mPanelGrid.Controls.Add(this.mGridDiagnosisState);
            this.mPanelGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mPanelGrid.Location = new System.Drawing.Point(0, 102);
            this.mPanelGrid.Name = "mPanelGrid";
            this.mPanelGrid.Size = new System.Drawing.Size(566, 131);
            this.mPanelGrid.TabIndex = 6;
            // 
            // ctrlDiagnosisGrid
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.mPanalMain);
            this.Name = "ctrlDiagnosisGrid";
            this.Size = new System.Drawing.Size(566, 233);
            ((System.ComponentModel.ISupportInitialize)(this.mGridDiagnosisState)).EndInit();
            this.mPanelFilter.ResumeLayout(false);
            this.mPanelFilter.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxPassive)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxNotSupported)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxCheckFunction)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxOutOfSpec)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxFailure)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxMaintenanceRequired)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mPictureBoxActive)).EndInit();
            this.mPanalMain.ResumeLayout(false);
            this.mPanelGrid.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private C1FlexGrid mGridDiagnosisState;
        private ImageList mImageListStatus;
        private Panel mPanelFilter;
        private Button mButtonPerformFiltering;
        private Label mLabelTo;
        private Label mLabelFrom;
        private DateTimePicker mDateTimePickerTo;
        private DateTimePicker mDateTimePickerFrom;
        private TextBox mTextBoxEnterDeviceName;
        private CheckBox mCheckBoxShowLastState;
        private Panel mPanalMain;
        private Panel mPanelGrid;
        private Label mLabelDeviceTag;
        private Label mLabelStatus;
        private CheckBox mCheckBoxNotSupported;
        private CheckBox mCheckBoxCheckFunction;
        private CheckBox mCheckBoxOutOfSpec;
        private CheckBox mCheckBoxFailure;
        private CheckBox mCheckBoxMaintenance;
        private CheckBox mCheckBoxActive;
        private CheckBox mCheckBoxPassive;
        private Button mButtonResetFilter;
        private PictureBox mPictureBoxActive;
        private PictureBox mPictureBoxPassive;
        private PictureBox mPictureBoxNotSupported;
        private PictureBox mPictureBoxCheckFunction;
        private PictureBox mPictureBoxOutOfSpec;
        private PictureBox mPictureBoxFailure;
        private PictureBox mPictureBoxMaintenanceRequired;
    }
}
