/*
 * First page of a two-step text import wizard. It previews five lines of an open text file and
 * lets the user choose delimited or fixed-width parsing, the delimiters, text qualifier, start row
 * and heading row, or place column breaks on a ruler. Each control handler writes its choice into
 * the shared EWizTextOpts object and invalidates the data panel. That panel's Paint handler
 * re-reads the preview lines, lays them out in columns and redraws them with the breaks. SetData
 * must run before the form loads; on Next or closing, SaveData splits up to twenty rows into
 * per-column lists and hands them with the options to Page2, which is then shown modally.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.IO;

namespace ArcHydroGW.ArcHydro.Forms
{
	internal class FormTextImport1 : System.Windows.Forms.Form
	{
        //Constants
        private const int DELIMSPACE = 0x0001;
        /// <summary>
        /// Bits in delimflags, one per delimiter check box. Each toggle handler flips its own bit
        /// with XOR as the click toggles the box, and OnSetActive reads the bits back into the
        /// boxes.
        /// </summary>
        private const int DELIMTAB = 0x0002;
        private const int DELIMSEMI = 0x0004;
        private const int DELIMCOMMA = 0x0008;
        private const int DELIMOTHER = 0x0010;
        /// <summary>
        /// Matches the values stored in delimtype: DELIMIT is 0, which splits on delimiters, and
        /// FIX is 1, which splits at the positions in fixedlines. The handlers write the raw
        /// numbers 0 and 1.
        /// </summary>
        public enum DelimitType { DELIMIT, FIX };
        //Variables
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.RadioButton m_rbtDelimited;
        private System.Windows.Forms.RadioButton m_rbtFixed;
        private System.Windows.Forms.CheckBox m_togSpace;
        private System.Windows.Forms.CheckBox m_togComma;
        private System.Windows.Forms.CheckBox m_togConsec;
        private System.Windows.Forms.CheckBox m_togTab;
        private System.Windows.Forms.CheckBox m_togOther;
        private System.Windows.Forms.CheckBox m_togSemicolon;
        private System.Windows.Forms.TextBox m_edtOther;
        private System.Windows.Forms.CheckBox m_togSkip;
        private System.Windows.Forms.CheckBox m_togHeadingRow;
        private System.Windows.Forms.NumericUpDown m_edtStartRow;
        private System.Windows.Forms.Panel m_canRuler;
        private System.Windows.Forms.Panel m_canData;
        private System.Windows.Forms.Label m_txtSetCol;
        private System.Windows.Forms.Button m_btnRow1;
        private System.Windows.Forms.Button m_btnRow2;
        private System.Windows.Forms.Button m_btnRow3;
        private System.Windows.Forms.Button m_btnRow4;
        private System.Windows.Forms.Button m_btnRow5;
        private System.Windows.Forms.VScrollBar m_sclVert;
        private System.Windows.Forms.HScrollBar m_sclHoriz;
        private System.Windows.Forms.Label m_txtFixed;
        private System.Windows.Forms.Label m_txtFixed1;
        private System.Windows.Forms.ComboBox m_cbxQualifier;
        private System.Windows.Forms.Label m_txtQualifier;
        private System.ComponentModel.Container components;

        /// <summary>
        /// Options shared with the wizard. SetData replaces the instance made in the constructor
        /// with the caller's.
        /// </summary>
        private ArcHydro.Import.EWizTextOpts m_textopts;
        /// <summary>
        /// Exactly five preview slots, shown from currline downward. Rows past the end of the file
        /// hold empty strings.
        /// </summary>
        private string[] m_textlines;
        /// <summary>
        /// Pixel width given to one character (12, set on load) and how many characters fit across
        /// the data panel. Every column-to-pixel conversion multiplies by m_charwidth and adds a
        /// 5-pixel margin.
        /// </summary>
        private int m_charwidth, m_numchars;
        /// <summary>
        /// First character column shown, driven by the horizontal scroll bar. It is subtracted from
        /// every offset before drawing.
        /// </summary>
        private int m_currhoriz;
        /// <summary>
        /// m_dragline is the index in fixedlines of the break being dragged, or -1 when none is
        /// selected. m_oldline records the line the last preview read started at.
        /// </summary>
        private int m_dragline, m_oldline;
        private System.Drawing.Point m_ptMinTrackSize;
        private string m_filename;
        /// <summary>
        /// True until the first GetPreviewText call, which reads from the stream's current position
        /// without rewinding.
        /// </summary>
        private bool m_first;
        /// <summary>
        /// Stream supplied by SetData. Methods here move its Position and set it back after
        /// reading.
        /// </summary>
        private FileStream m_fp;
        /// <summary>
        /// Character offsets of the separators between formatted delimited columns, rebuilt on each
        /// repaint by FormatPreviewDelimText.
        /// </summary>
        private ArrayList m_delimcols;
        private System.Drawing.Font m_font;
        /// <summary>
        /// Where the mouse went down on the ruler. A mouse-move drag starts only after the pointer
        /// moves more than one character width away from here.
        /// </summary>
        private System.Drawing.Point m_mouseDownLocation;

        private ESRI.ArcGIS.Framework.IApplication m_application;
        /// <summary>
        /// Column lists last built by SaveData and exposed through Data.
        /// </summary>
        private ArrayList m_data;
        /// <summary>
        /// Wizard arguments from SetData. Page2 and Output are reached through them.
        /// </summary>
        private ArcHydro.Import.textimportwizargs m_arguments;
        private bool m_AssignHydroID;
        private Button m_btnCancel;
        private Button m_btnNext;
        private Button m_btnBack;

        /// <summary>
        /// Builds the controls and default state. The stream, file name, options and arguments
        /// arrive later from SetData, which has to run before the form is shown.
        /// </summary>
        public FormTextImport1(ESRI.ArcGIS.Framework.IApplication a_application)
        {
            InitializeComponent();
            m_textopts = new ArcHydro.Import.EWizTextOpts();
            m_textlines = new string[5];
            m_textlines.Initialize();
            m_charwidth = 0; m_numchars = 0;
            m_currhoriz = 0;
            m_ptMinTrackSize = new Point();
            m_ptMinTrackSize.X = 0;
            m_ptMinTrackSize.Y = 0;
            m_filename = "";
            m_dragline = -1;
            m_oldline = 0;
            m_first = true;
            m_fp = null;
            m_delimcols = new ArrayList();
            m_application = a_application;
        }
        /// <summary>
        /// Drops the application reference, which is shared with the wizard, and releases the stream
        /// passed in through SetData.
        /// </summary>
        ~FormTextImport1()
        {
            if ( m_application != null )
            {
                m_application = null;
            }
            if ( m_fp != null )
            {
                m_fp.Dispose();
                m_fp.Close();
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormTextImport1));
            this.m_rbtDelimited = new System.Windows.Forms.RadioButton();
            this.m_rbtFixed = new System.Windows.Forms.RadioButton();
            this.m_togSpace = new System.Windows.Forms.CheckBox();
            this.m_togComma = new System.Windows.Forms.CheckBox();
            this.m_togConsec = new System.Windows.Forms.CheckBox();
            this.m_togTab = new System.Windows.Forms.CheckBox();
            this.m_togOther = new System.Windows.Forms.CheckBox();
            this.m_togSemicolon = new System.Windows.Forms.CheckBox();
            this.m_edtOther = new System.Windows.Forms.TextBox();
            this.m_togSkip = new System.Windows.Forms.CheckBox();
            this.m_togHeadingRow = new System.Windows.Forms.CheckBox();
            this.m_canRuler = new System.Windows.Forms.Panel();
            this.m_canData = new System.Windows.Forms.Panel();
            this.label1 = new System.Windows.Forms.Label();
            this.m_txtSetCol = new System.Windows.Forms.Label();
            this.m_btnRow1 = new System.Windows.Forms.Button();
            this.m_btnRow2 = new System.Windows.Forms.Button();
            this.m_btnRow3 = new System.Windows.Forms.Button();
            this.m_btnRow4 = new System.Windows.Forms.Button();
            this.m_btnRow5 = new System.Windows.Forms.Button();
            this.m_sclVert = new System.Windows.Forms.VScrollBar();
            this.m_sclHoriz = new System.Windows.Forms.HScrollBar();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.m_txtFixed = new System.Windows.Forms.Label();
            this.m_txtFixed1 = new System.Windows.Forms.Label();
            this.m_cbxQualifier = new System.Windows.Forms.ComboBox();
            this.m_txtQualifier = new System.Windows.Forms.Label();
            this.m_edtStartRow = new System.Windows.Forms.NumericUpDown();
            this.m_btnCancel = new System.Windows.Forms.Button();
            this.m_btnNext = new System.Windows.Forms.Button();
            this.m_btnBack = new System.Windows.Forms.Button();
            this.groupBox2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_edtStartRow)).BeginInit();
            this.SuspendLayout();
            // 
            // m_rbtDelimited
            // 
            this.m_rbtDelimited.Location = new System.Drawing.Point(24, 46);
            this.m_rbtDelimited.Name = "m_rbtDelimited";
            this.m_rbtDelimited.Size = new System.Drawing.Size(104, 24);
            this.m_rbtDelimited.TabIndex = 0;
            this.m_rbtDelimited.Text = "Delimited";
            this.m_rbtDelimited.Click += new System.EventHandler(this.OnRbtDelimeted);
            // 
            // m_rbtFixed
            // 
            this.m_rbtFixed.Location = new System.Drawing.Point(24, 72);
            this.m_rbtFixed.Name = "m_rbtFixed";
            this.m_rbtFixed.Size = new System.Drawing.Size(104, 24);
            this.m_rbtFixed.TabIndex = 1;
            this.m_rbtFixed.Text = "Fixed Width";
            this.m_rbtFixed.Click += new System.EventHandler(this.OnRbtFixed);
            // 
            // m_togSpace
            // 
            this.m_togSpace.Location = new System.Drawing.Point(224, 46);
            this.m_togSpace.Name = "m_togSpace";
            this.m_togSpace.Size = new System.Drawing.Size(64, 24);
            this.m_togSpace.TabIndex = 2;
            this.m_togSpace.Text = "Space";
            this.m_togSpace.Click += new System.EventHandler(this.OnTogSpace);
            // 
            // m_togComma
            // 
            this.m_togComma.Location = new System.Drawing.Point(224, 66);
            this.m_togComma.Name = "m_togComma";
            this.m_togComma.Size = new System.Drawing.Size(64, 24);
            this.m_togComma.TabIndex = 3;
            this.m_togComma.Text = "Comma";
            this.m_togComma.Click += new System.EventHandler(this.OnTogComma);
            // 
            // m_togConsec
            // 
            this.m_togConsec.Location = new System.Drawing.Point(224, 92);
            this.m_togConsec.Name = "m_togConsec";
            this.m_togConsec.Size = new System.Drawing.Size(216, 24);
            this.m_togConsec.TabIndex = 4;
            this.m_togConsec.Text = "Treat consecutive delimiters as one";
            this.m_togConsec.Click += new System.EventHandler(this.OnTogConsecutive);
            // 
            // m_togTab
            // 
            this.m_togTab.Location = new System.Drawing.Point(306, 46);
            this.m_togTab.Name = "m_togTab";
            this.m_togTab.Size = new System.Drawing.Size(62, 24);
            this.m_togTab.TabIndex = 5;
            this.m_togTab.Text = "Tab";
            this.m_togTab.Click += new System.EventHandler(this.OnTogTab);
            // 
            // m_togOther
            // 
            this.m_togOther.Location = new System.Drawing.Point(306, 66);
            this.m_togOther.Name = "m_togOther";
            this.m_togOther.Size = new System.Drawing.Size(62, 24);
            this.m_togOther.TabIndex = 6;
            this.m_togOther.Text = "Other:";
            this.m_togOther.Click += new System.EventHandler(this.OnTogOther);
            // 
            // m_togSemicolon
            // 
            this.m_togSemicolon.Location = new System.Drawing.Point(426, 46);
            this.m_togSemicolon.Name = "m_togSemicolon";
            this.m_togSemicolon.Size = new System.Drawing.Size(104, 24);
            this.m_togSemicolon.TabIndex = 7;
            this.m_togSemicolon.Text = "Semicolon";
            this.m_togSemicolon.Click += new System.EventHandler(this.OnTogSemicolon);
            // 
            // m_edtOther
            // 
            this.m_edtOther.Location = new System.Drawing.Point(378, 66);
            this.m_edtOther.Name = "m_edtOther";
            this.m_edtOther.Size = new System.Drawing.Size(40, 20);
            this.m_edtOther.TabIndex = 8;
            this.m_edtOther.Leave += new System.EventHandler(this.OnEdtOther);
            // 
            // m_togSkip
            // 
            this.m_togSkip.Location = new System.Drawing.Point(494, 92);
            this.m_togSkip.Name = "m_togSkip";
            this.m_togSkip.Size = new System.Drawing.Size(144, 24);
            this.m_togSkip.TabIndex = 9;
            this.m_togSkip.Text = "Skip leading delimiters";
            this.m_togSkip.Click += new System.EventHandler(this.OnTogSkip);
            // 
            // m_togHeadingRow
            // 
            this.m_togHeadingRow.Location = new System.Drawing.Point(340, 144);
            this.m_togHeadingRow.Name = "m_togHeadingRow";
            this.m_togHeadingRow.Size = new System.Drawing.Size(104, 24);
            this.m_togHeadingRow.TabIndex = 12;
            this.m_togHeadingRow.Text = "Heading row";
            this.m_togHeadingRow.Click += new System.EventHandler(this.OnTogHeadingRow);
            // 
            // m_canRuler
            // 
            this.m_canRuler.Location = new System.Drawing.Point(76, 198);
            this.m_canRuler.Name = "m_canRuler";
            this.m_canRuler.Size = new System.Drawing.Size(702, 46);
            this.m_canRuler.TabIndex = 13;
            this.m_canRuler.Paint += new System.Windows.Forms.PaintEventHandler(this.PaintCanvasRuler);
            this.m_canRuler.DragOver += new System.Windows.Forms.DragEventHandler(this.CanvasDragRuler);
            this.m_canRuler.MouseMove += new System.Windows.Forms.MouseEventHandler(this.CanvasMouseMove);
            this.m_canRuler.MouseDown += new System.Windows.Forms.MouseEventHandler(this.CanvasButtonDownRuler);
            this.m_canRuler.MouseUp += new System.Windows.Forms.MouseEventHandler(this.CanvasButtonUpRuler);
            // 
            // m_canData
            // 
            this.m_canData.Location = new System.Drawing.Point(76, 248);
            this.m_canData.Name = "m_canData";
            this.m_canData.Size = new System.Drawing.Size(702, 100);
            this.m_canData.TabIndex = 14;
            this.m_canData.Paint += new System.Windows.Forms.PaintEventHandler(this.PaintCanvasData);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(98, 146);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(104, 23);
            this.label1.TabIndex = 15;
            this.label1.Text = "Start import at row:";
            // 
            // m_txtSetCol
            // 
            this.m_txtSetCol.Location = new System.Drawing.Point(210, 18);
            this.m_txtSetCol.Name = "m_txtSetCol";
            this.m_txtSetCol.Size = new System.Drawing.Size(174, 23);
            this.m_txtSetCol.TabIndex = 16;
            this.m_txtSetCol.Text = "Set the column breaks:";
            // 
            // m_btnRow1
            // 
            this.m_btnRow1.Location = new System.Drawing.Point(16, 248);
            this.m_btnRow1.Name = "m_btnRow1";
            this.m_btnRow1.Size = new System.Drawing.Size(56, 20);
            this.m_btnRow1.TabIndex = 17;
            this.m_btnRow1.Text = "1";
            // 
            // m_btnRow2
            // 
            this.m_btnRow2.Location = new System.Drawing.Point(16, 268);
            this.m_btnRow2.Name = "m_btnRow2";
            this.m_btnRow2.Size = new System.Drawing.Size(56, 20);
            this.m_btnRow2.TabIndex = 18;
            this.m_btnRow2.Text = "2";
            // 
            // m_btnRow3
            // 
            this.m_btnRow3.Location = new System.Drawing.Point(16, 288);
            this.m_btnRow3.Name = "m_btnRow3";
            this.m_btnRow3.Size = new System.Drawing.Size(56, 20);
            this.m_btnRow3.TabIndex = 19;
            this.m_btnRow3.Text = "3";
            // 
            // m_btnRow4
            // 
            this.m_btnRow4.Location = new System.Drawing.Point(16, 308);
            this.m_btnRow4.Name = "m_btnRow4";
            this.m_btnRow4.Size = new System.Drawing.Size(56, 20);
            this.m_btnRow4.TabIndex = 20;
            this.m_btnRow4.Text = "4";
            // 
            // m_btnRow5
            // 
            this.m_btnRow5.Location = new System.Drawing.Point(16, 328);
            this.m_btnRow5.Name = "m_btnRow5";
            this.m_btnRow5.Size = new System.Drawing.Size(56, 20);
            this.m_btnRow5.TabIndex = 21;
            this.m_btnRow5.Text = "5";
            // 
            // m_sclVert
            // 
            this.m_sclVert.Location = new System.Drawing.Point(782, 244);
            this.m_sclVert.Name = "m_sclVert";
            this.m_sclVert.Size = new System.Drawing.Size(20, 104);
            this.m_sclVert.TabIndex = 22;
            this.m_sclVert.Scroll += new System.Windows.Forms.ScrollEventHandler(this.OnSclVert);
            // 
            // m_sclHoriz
            // 
            this.m_sclHoriz.Location = new System.Drawing.Point(72, 350);
            this.m_sclHoriz.Name = "m_sclHoriz";
            this.m_sclHoriz.Size = new System.Drawing.Size(708, 18);
            this.m_sclHoriz.TabIndex = 23;
            this.m_sclHoriz.Scroll += new System.Windows.Forms.ScrollEventHandler(this.OnSclHoriz);
            // 
            // groupBox1
            // 
            this.groupBox1.Location = new System.Drawing.Point(14, 174);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(800, 204);
            this.groupBox1.TabIndex = 24;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "File preview";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.m_txtFixed);
            this.groupBox2.Controls.Add(this.m_txtFixed1);
            this.groupBox2.Location = new System.Drawing.Point(14, 2);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(800, 140);
            this.groupBox2.TabIndex = 25;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "File import options";
            // 
            // m_txtFixed
            // 
            this.m_txtFixed.Location = new System.Drawing.Point(226, 40);
            this.m_txtFixed.Name = "m_txtFixed";
            this.m_txtFixed.Size = new System.Drawing.Size(418, 23);
            this.m_txtFixed.TabIndex = 0;
            this.m_txtFixed.Text = "Lines with an arrow signify a column break";
            // 
            // m_txtFixed1
            // 
            this.m_txtFixed1.Location = new System.Drawing.Point(264, 64);
            this.m_txtFixed1.Name = "m_txtFixed1";
            this.m_txtFixed1.Size = new System.Drawing.Size(360, 56);
            this.m_txtFixed1.TabIndex = 26;
            this.m_txtFixed1.Text = resources.GetString("m_txtFixed1.Text");
            // 
            // m_cbxQualifier
            // 
            this.m_cbxQualifier.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.m_cbxQualifier.Items.AddRange(new object[] {
            "none",
            "\"",
            "\'"});
            this.m_cbxQualifier.Location = new System.Drawing.Point(594, 62);
            this.m_cbxQualifier.Name = "m_cbxQualifier";
            this.m_cbxQualifier.Size = new System.Drawing.Size(92, 21);
            this.m_cbxQualifier.TabIndex = 27;
            this.m_cbxQualifier.SelectedIndexChanged += new System.EventHandler(this.OnCbxQualifier);
            // 
            // m_txtQualifier
            // 
            this.m_txtQualifier.Location = new System.Drawing.Point(494, 70);
            this.m_txtQualifier.Name = "m_txtQualifier";
            this.m_txtQualifier.Size = new System.Drawing.Size(92, 16);
            this.m_txtQualifier.TabIndex = 28;
            this.m_txtQualifier.Text = "Text qualifier:";
            // 
            // m_edtStartRow
            // 
            this.m_edtStartRow.Location = new System.Drawing.Point(208, 144);
            this.m_edtStartRow.Name = "m_edtStartRow";
            this.m_edtStartRow.Size = new System.Drawing.Size(48, 20);
            this.m_edtStartRow.TabIndex = 29;
            this.m_edtStartRow.ValueChanged += new System.EventHandler(this.OnSpnScroll);
            // 
            // m_btnCancel
            // 
            this.m_btnCancel.Location = new System.Drawing.Point(741, 390);
            this.m_btnCancel.Name = "m_btnCancel";
            this.m_btnCancel.Size = new System.Drawing.Size(75, 23);
            this.m_btnCancel.TabIndex = 30;
            this.m_btnCancel.Text = "Cancel";
            this.m_btnCancel.UseVisualStyleBackColor = true;
            this.m_btnCancel.Click += new System.EventHandler(this.OnClickCancel);
            // 
            // m_btnNext
            // 
            this.m_btnNext.Location = new System.Drawing.Point(645, 390);
            this.m_btnNext.Name = "m_btnNext";
            this.m_btnNext.Size = new System.Drawing.Size(75, 23);
            this.m_btnNext.TabIndex = 31;
            this.m_btnNext.Text = "Next >";
            this.m_btnNext.UseVisualStyleBackColor = true;
            this.m_btnNext.Click += new System.EventHandler(this.OnClickNext);
            // 
            // m_btnBack
            // 
            this.m_btnBack.Location = new System.Drawing.Point(569, 390);
            this.m_btnBack.Name = "m_btnBack";
            this.m_btnBack.Size = new System.Drawing.Size(75, 23);
            this.m_btnBack.TabIndex = 32;
            this.m_btnBack.Text = "< Back";
            this.m_btnBack.UseVisualStyleBackColor = true;
            // 
            // FormTextImport1
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(828, 425);
            this.Controls.Add(this.m_btnBack);
            this.Controls.Add(this.m_btnNext);
            this.Controls.Add(this.m_btnCancel);
            this.Controls.Add(this.m_edtStartRow);
            this.Controls.Add(this.m_txtQualifier);
            this.Controls.Add(this.m_cbxQualifier);
            this.Controls.Add(this.m_sclHoriz);
            this.Controls.Add(this.m_sclVert);
            this.Controls.Add(this.m_btnRow5);
            this.Controls.Add(this.m_btnRow4);
            this.Controls.Add(this.m_btnRow3);
            this.Controls.Add(this.m_btnRow2);
            this.Controls.Add(this.m_btnRow1);
            this.Controls.Add(this.m_txtSetCol);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.m_canData);
            this.Controls.Add(this.m_canRuler);
            this.Controls.Add(this.m_togHeadingRow);
            this.Controls.Add(this.m_togSkip);
            this.Controls.Add(this.m_edtOther);
            this.Controls.Add(this.m_togSemicolon);
            this.Controls.Add(this.m_togOther);
            this.Controls.Add(this.m_togTab);
            this.Controls.Add(this.m_togConsec);
            this.Controls.Add(this.m_togComma);
            this.Controls.Add(this.m_togSpace);
            this.Controls.Add(this.m_rbtFixed);
            this.Controls.Add(this.m_rbtDelimited);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.groupBox2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "FormTextImport1";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "File Import Wizard - Step 1 of 2";
            this.Load += new System.EventHandler(this.OnInitDialog);
            this.Activated += new System.EventHandler(this.OnSetActive);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OnFormClosing);
            this.groupBox2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.m_edtStartRow)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
		#endregion

        /// <summary>
        /// Option value 0 is delimited and 1 is fixed width, matching DelimitType. DoDimming swaps
        /// the visible controls, and the repaint reformats the preview.
        /// </summary>
        private void OnRbtDelimeted(object sender, System.EventArgs e)
        {
            m_textopts.delimtype = 0;
            DoDimming();
            m_canData.Invalidate();
        }
        private void OnRbtFixed(object sender, System.EventArgs e)
        {
            m_textopts.delimtype = 1;
            DoDimming();
            m_canData.Invalidate();
        }
        private void OnTogSpace(object sender, System.EventArgs e)
        {
            // Clicking toggles the check box, and XOR flips the matching bit the same way.
            m_textopts.delimflags ^= DELIMSPACE;
            m_canData.Invalidate();
        }
        private void OnTogComma(object sender, System.EventArgs e)
        {
            m_textopts.delimflags ^= DELIMCOMMA;
            m_canData.Invalidate();
        }
        private void OnTogConsecutive(object sender, System.EventArgs e)
        {
            m_textopts.consecdelim = m_togConsec.Checked;
            m_canData.Invalidate();
        }
        private void OnTogTab(object sender, System.EventArgs e)
        {
            m_textopts.delimflags ^= DELIMTAB;
            m_canData.Invalidate();
        }
        private void OnTogOther(object sender, System.EventArgs e)
        {
            // Other also needs DoDimming, which enables or disables the Other text box from this
            // bit.
            m_textopts.delimflags ^= DELIMOTHER;
            DoDimming();
            m_canData.Invalidate();
        }
        /// <summary>
        /// Runs on Leave, so a typed delimiter takes effect only after focus moves out of the box.
        /// </summary>
        private void OnEdtOther(object sender, System.EventArgs e)
        {
            if (m_edtOther.Handle!=null)
            {
                m_textopts.otherdelim = m_edtOther.Text;
            }
            if (m_canData.Handle != null)
                m_canData.Invalidate();
        }
        private void OnTogSemicolon(object sender, System.EventArgs e)
        {
            m_textopts.delimflags ^= DELIMSEMI;
            m_canData.Invalidate();
        }
        private void OnTogSkip(object sender, System.EventArgs e)
        {
            m_textopts.skipleading = m_togSkip.Checked;
            m_canData.Invalidate();
        }
        /// <summary>
        /// Index 0 is none, 1 the double quote and 2 the single quote, in the order the items are
        /// added. Code elsewhere here treats 0 as no qualifier.
        /// </summary>
        private void OnCbxQualifier(object sender, System.EventArgs e)
        {
            m_textopts.qualifier = m_cbxQualifier.SelectedIndex;
            m_canData.Invalidate(); 
        }
        private void OnEdtStartRow(object sender, System.EventArgs e)
        {
            if (m_edtStartRow.Handle!=null)
            {
                if (m_edtStartRow.Text.Length > 0)
                {
                    m_textopts.firstrow = int.Parse(m_edtStartRow.Text);
                }
                else
                {
                    m_textopts.firstrow = 1;
                }
            }
            if (m_canData.Handle!= null)
                m_canData.Invalidate();
            
        }
        private void OnTogHeadingRow(object sender, System.EventArgs e)
        {
            m_textopts.headerrow = m_togHeadingRow.Checked;
            m_canData.Invalidate();
        }
        /// <summary>
        /// Shows either the delimiter controls or the fixed-width hints and ruler, based on
        /// delimtype; any value other than 0 counts as fixed width. It then enables the Other text
        /// box only while the Other bit is set.
        /// </summary>
        private void DoDimming()
        {
            if (m_textopts.delimtype == (int)DelimitType.DELIMIT)
            {
                m_txtSetCol.Text = "Set the column delimiters:";
                m_txtFixed.Visible = false;
                m_txtFixed1.Visible = false;
                m_togSpace.Visible = true;
                m_togComma.Visible = true;
                m_togConsec.Visible = true;
                m_togTab.Visible = true;
                m_togOther.Visible = true;
                m_edtOther.Visible = true;
                m_togSemicolon.Visible = true;
                m_togSkip.Visible = true;
                m_txtQualifier.Visible = true;
                m_cbxQualifier.Visible = true;
                m_canRuler.Visible = false;
            }
            else
            {
                m_txtSetCol.Text = "Set the column breaks:";
                m_txtFixed.Visible = true;
                m_txtFixed1.Visible = true;
                m_togSpace.Visible = false;
                m_togComma.Visible = false;
                m_togConsec.Visible = false;
                m_togTab.Visible = false;
                m_togOther.Visible = false;
                m_edtOther.Visible = false;
                m_togSemicolon.Visible = false;
                m_togSkip.Visible = false;
                m_txtQualifier.Visible = false;
                m_cbxQualifier.Visible = false;
                m_canRuler.Visible = true;
            }
            if ((m_textopts.delimflags & DELIMOTHER) != 0)
            {
                m_edtOther.Enabled = true;
            }
            else
                m_edtOther.Enabled = false;
        }
        /// <summary>
        /// Enables the horizontal scroll bar only when the longest preview line is at least as long
        /// as the number of characters that fit, and sets its range to the excess. Example: a
        /// 702-pixel panel with 12-pixel characters holds 58 characters, so a longest line of 70
        /// gives a range of 12.
        /// </summary>
        private void SetUpHorizScrollBar(bool firsttime)
        {
            int i, max, offset, range;

            if (firsttime)
            {
                System.Drawing.Rectangle rect = m_canData.ClientRectangle;
                int width = rect.Width;
                int height = rect.Height;

                // Divides by m_charwidth, which stays zero until OnInitDialog sets it.
                m_numchars = width / m_charwidth;
            }
            max = 0;

            offset = 0;
            for (i = 0; i < 5 && i < m_textopts.numlines; i++)
            {
                string line = m_textlines[i];
                offset = line.Length;
                max = offset > max ? offset : max;
            }
            // Lines shorter than the visible width need no scrolling, so the offset returns to 0.
            if (max < m_numchars)
            {
                m_sclHoriz.Enabled = false;
                m_currhoriz = 0;
                return;
            }
            m_sclHoriz.Enabled = true;
            range = max - m_numchars;
            // Keeps the current offset inside the new range when a shorter set of lines has been
            // loaded.
            m_currhoriz = m_currhoriz < range ? m_currhoriz : range;

            m_sclHoriz.Maximum = range;
            m_sclHoriz.Minimum = 0;
            m_sclHoriz.SmallChange = 1;
            m_sclHoriz.LargeChange = 1;
        }
        /// <summary>
        /// Runs on Load and again when Page2 returns neither OK nor Cancel. It opens the file named
        /// in SetData to check that it can be read, resets the start row to 1, picks the preview
        /// font and character width, and pushes the option values into the controls. It then calls
        /// OnSetActive to build the preview.
        /// </summary>
        private void OnInitDialog(object sender, System.EventArgs e)
        {
            int firstrow;
            FileStream pFile;

            System.Drawing.Rectangle rect = this.ClientRectangle;

            m_ptMinTrackSize.X = rect.Right;
            m_ptMinTrackSize.Y = rect.Bottom;

            // The FileStream constructor throws if the file cannot be opened for reading. This
            // stream is only used for that check and is closed below.
            pFile = new FileStream(m_filename, FileMode.Open, FileAccess.Read);

            // Each load starts the import at row 1, whatever value the options held before.
            m_textopts.firstrow = 1;

            m_font = new System.Drawing.Font("Courier New", 14);

            // Fixed pixel step per character for the 14-point Courier New font. Drawing and hit
            // testing use this value rather than measuring the font.
            m_charwidth = 12;

            if (m_textopts.firstrow != 1)
            {
                m_togHeadingRow.Checked = true;
                m_textopts.headerrow = true;
                m_textopts.firstrow--;
            }
            else
            {
                m_togHeadingRow.Checked = false;
                m_textopts.headerrow = false;
            }
            firstrow = m_textopts.firstrow;

         
            m_edtStartRow.Minimum = 1;
            m_edtStartRow.Maximum = 50;

            m_edtStartRow.Text = firstrow.ToString();

            m_textopts.firstrow = firstrow;

            pFile.Dispose();
            pFile.Close();

            // Selects the item whose index matches the stored qualifier. This also fires
            // OnCbxQualifier, which writes the same value back.
            m_cbxQualifier.SelectedIndex = m_textopts.qualifier;

            if (m_textopts.delimtype == 0)
            {
                m_rbtDelimited.Checked = true;
                m_rbtFixed.Checked = false;
            }
            else
            {
                m_rbtDelimited.Checked = false;
                m_rbtFixed.Checked = true;
            }
            m_edtOther.Text = m_textopts.otherdelim;
            m_togConsec.Checked = m_textopts.consecdelim;
            m_togSkip.Checked = m_textopts.skipleading;
            m_togHeadingRow.Checked = m_textopts.headerrow;
            // This is the first wizard page, so Back stays disabled.
            m_btnBack.Enabled = false;
            OnSetActive(sender, e);
        }
        /// <summary>
        /// Runs each time the form is activated and once from OnInitDialog. It syncs the check
        /// boxes from the delimiter bits and sizes the start-row spinner and vertical scroll bar
        /// from numlines. It then reloads and reformats the preview, fills in default fixed-width
        /// breaks when none exist, and resets the horizontal scroll bar.
        /// </summary>
        private void OnSetActive(object sender, System.EventArgs e)
        {
            if ((m_textopts.delimflags & DELIMSPACE) != 0)
            {
                m_togSpace.Checked = true;
            }
            else m_togSpace.Checked = false;
            if ((m_textopts.delimflags & DELIMTAB) != 0)
            {
                m_togTab.Checked = true;
            }
            else m_togTab.Checked = false;
            if ((m_textopts.delimflags & DELIMSEMI) != 0)
            {
                m_togSemicolon.Checked = true;
            }
            else m_togSemicolon.Checked = false;
            if ((m_textopts.delimflags & DELIMCOMMA) != 0)
            {
                m_togComma.Checked = true;
            }
            else m_togComma.Checked = false;
            if ((m_textopts.delimflags & DELIMOTHER) != 0)
            {
                m_togOther.Checked = true;
            }
            else m_togOther.Checked = false;
            m_edtStartRow.Minimum = 1;
            // Row numbers are 1-based, so the latest start row offered is numlines - 1.
            m_edtStartRow.Maximum = m_textopts.numlines - 1;

            // The vertical bar is needed only when the file has more lines than the five preview
            // rows. Its Value becomes currline, from 0 to numlines - 1.
            if (m_textopts.numlines > 5)
            {
                m_sclVert.Minimum = 0;
                m_sclVert.Maximum = m_textopts.numlines - 1;
                m_sclVert.SmallChange = 1;
                m_sclVert.LargeChange = 1;
                m_sclVert.Enabled = true;
            }
            else
            {
                m_sclVert.Enabled = false;
            }

            DoDimming();
            GetPreviewText();
            FormatPreviewDelimText();
            // Breaks are guessed from the data only when the options hold none, so breaks already
            // set survive re-activation.
            if (m_textopts.fixedlines.Count==0)
                SetUpDefaultFixedCols();
            SetUpHorizScrollBar(true);
        }
        /// <summary>
        /// Scrolls the preview and the ruler together so the break markers stay over the same
        /// characters.
        /// </summary>
        private void OnSclHoriz(object sender, System.Windows.Forms.ScrollEventArgs e)
        {
            m_currhoriz = m_sclHoriz.Value;
            m_canData.Invalidate();
            m_canRuler.Invalidate();
        }
        /// <summary>
        /// Clamps the top preview line to 0..numlines-1. It then resizes the horizontal range,
        /// because the five new lines may have a different longest length.
        /// </summary>
        private void OnSclVert(object sender, System.Windows.Forms.ScrollEventArgs e)
        {
            m_textopts.currline = m_sclVert.Value;
            if (m_textopts.currline<0)
                m_textopts.currline = 0;
            if (m_textopts.currline > m_textopts.numlines - 1)
                m_textopts.currline = m_textopts.numlines - 1;
            SetUpHorizScrollBar(true);
            m_canData.Invalidate();
        }
        /// <summary>
        /// Loads the five preview lines starting at currline into m_textlines, using "" past the
        /// end of the file. The first call reads from wherever m_fp stands. Later calls rewind and
        /// skip currline lines, and the position is set back to where the read began.
        /// </summary>
        private bool GetPreviewText()
        {
            try
            {
                int i;
                long filepos = 0, currcount = 0;
                string s;
                int currline = m_textopts.currline;

                StreamReader pFile = null;
                if( m_first )
                {
                    m_oldline = 0;
                    m_first = false;
                    // The first read starts wherever the caller left the stream, and that position
                    // is restored afterwards.
                    filepos = m_fp.Position;
                    pFile = new StreamReader(m_fp);
                }
                else 
                {
                    // Later reads rewind and skip currline lines with a fresh reader, so each
                    // scroll scans from the start of the file.
                    m_fp.Position = 0;
                    m_oldline = 0;
                    pFile = new StreamReader(m_fp);
                    for (i = m_oldline; i < currline; i++)
                    {
                        if (pFile.Peek() > 0)
                        {
                            s = pFile.ReadLine();
                            currcount++;
                        }
                        else
                        {
                            s = "";
                        }
                    }
                }
                m_oldline = currline;

                // Fills at most five slots, and fewer when the file has under five lines, leaving
                // the remaining slots as they were.
                for (i = 0; i < 5 && i < m_textopts.numlines; i++)
                {
                    if (pFile.Peek()>=0)
                    {
                        s = pFile.ReadLine();
                    }
                    else
                    {
                        s = "";
                    }
                    m_textlines[i] = s;
                }
                // filepos is the starting position on the first call and stays 0 on every later
                // call.
                m_fp.Position = filepos;
            }
            catch
            {
                MessageBox.Show("Error getting preview text");
            }
          
            // Always returns true; a failure shows up only in the message box.
            return true;
        }
        /// <summary>
        /// Paints the data panel. It fills the background white, puts yellow bands over rows above
        /// the start row and a blue band over the heading row, and draws each preview line one
        /// character per cell starting at m_currhoriz. Then it draws a vertical line at each column
        /// break and relabels the five row buttons. Any exception ends painting without a message.
        /// </summary>
        private bool DisplayPreviewText(ref System.Windows.Forms.PaintEventArgs e)
        {
            try
            {
                int i, j, k, w, h, charlimit;
                System.Drawing.PointF pt, ptend, tranlocation;
                System.Drawing.SolidBrush black, white, blue, yellow;
                System.Drawing.Pen pen;
                string temp;

                int currline = m_textopts.currline;

                black = new SolidBrush(Color.Black);
                white = new SolidBrush(Color.White);
                blue = new SolidBrush(Color.Blue);
                yellow = new SolidBrush(Color.Yellow);
                pen = new Pen(Color.Black);

                pen.Width = 1;
                m_textopts.NumberOfImportColumns(ref m_fp);

                // Sizes come from the clip rectangle, which covers the whole panel after a plain
                // Invalidate().
                System.Drawing.Rectangle rect = e.ClipRectangle;
                w = rect.Width;
                h = rect.Height;

                if (w > 0 && h > 0)
                {
                    e.Graphics.FillRectangle(white, 0, 0, w, h);
                }

                //Paint Heading area and such
                int height = h/5;
                if (currline == 0 && m_textopts.firstrow == 1)
                {
                    //Heading row selected
                    if (m_textopts.headerrow)
                    {
                        e.Graphics.FillRectangle(blue, 0, 0, w, h/5);
                    }
                }

                if( !((currline == 0) && (m_textopts.firstrow==1)) )
                {
                    // diff counts how many skipped rows are still visible above the start row.
                    // Example: currline 0 and firstrow 3 give diff 2, so the top two rows turn
                    // yellow and, with a heading row, the third turns blue.
                    int diff = m_textopts.firstrow - currline-1;
                    if (diff < 0) diff = 0;
                    //No Heading row visible
                    if (diff > 0)
                    {
                        e.Graphics.FillRectangle(yellow, 0, 0, w, h / 5 * diff);
                        if (m_textopts.headerrow)
                        {
                            e.Graphics.FillRectangle(blue, 0, h / 5 * diff, w, h / 5);
                        }
                    }
                    else if (m_textopts.headerrow)
                    {
                        //paint first row as the heading row
                        if (m_textopts.firstrow - currline == 1)
                        {
                            e.Graphics.FillRectangle(blue, 0, 0, w, h / 5);
                        }
                    }
                }

                height = h / 5;
                // The first step of height moves the text down from -17. With a 100-pixel panel
                // each row is 20 pixels, so rows are drawn at y = 3, 23, 43, 63 and 83.
                pt = new PointF(5, -17);
                charlimit = w / m_charwidth;
                for (i = 0; i < 5 && i < m_textopts.numlines; i++)
                {
                    pt.X = 5;
                    pt.Y += height;

                    int len = m_textlines[i].Length;
                    // Draws no more characters than fit, starting at the horizontal offset. A line
                    // shorter than the offset gives a negative count, so the line draws nothing.
                    len = System.Math.Min(charlimit, len - m_currhoriz);

                    string thestr = "", thestr2 = m_textlines[i];
                    for (j = m_currhoriz; j < (len + m_currhoriz); j++)
                    {
                        // Each character gets its own 12-pixel cell so column offsets map straight
                        // to pixels.
                        thestr = string.Format("{0}", thestr2[j]);
                        e.Graphics.DrawString( thestr, m_font, black, pt);
                        pt.X += m_charwidth;
                    }
                }

                if (m_textopts.delimtype == (int)DelimitType.DELIMIT)
                {
                    // Delimited mode draws one line fewer than the column count reported for the
                    // file, one for each gap between columns.
                    k = m_textopts.NumberOfImportColumns( ref m_fp) - 1;
                }
                else
                {
                    //fixed delimtype
                    k = m_textopts.fixedlines.Count;
                }
                ptend = new PointF( 0,0 );
                tranlocation = new PointF( 0,0 );

                for (i = 0; i < k; i++)
                {
                    int curroffset;
                    double locationx;
                    if (m_textopts.delimtype == (int)DelimitType.DELIMIT)
                    {
                        // A break's x is 5 + 12 * (offset - m_currhoriz). For example, offset 10
                        // with no scrolling is drawn at x = 125.
                        curroffset = (int)m_delimcols[i];
                        curroffset -= m_currhoriz;
                        locationx = (5 + m_charwidth * curroffset);
                    }
                    else
                    {
                        curroffset = (int)m_textopts.fixedlines[i];
                        curroffset -= m_currhoriz;
                        locationx = (5 + m_charwidth * curroffset);
                    }
                    tranlocation.X = (float)locationx; tranlocation.Y = 0;
                    ptend.X = (float)locationx; ptend.Y = h;
                    e.Graphics.DrawLine( pen, tranlocation, ptend);
                    tranlocation = ptend;
                }

                // The row buttons show the 1-based line numbers of the five rows on screen.
                temp = string.Format("{0}", currline + 1);
                m_btnRow1.Text = temp;
                temp = string.Format("{0}", currline + 1 + 1);
                m_btnRow2.Text = temp;
                temp = string.Format("{0}", currline + 1+2);
                m_btnRow3.Text = temp;
                temp = string.Format("{0}", currline + 1+3);
                m_btnRow4.Text = temp;
                temp = string.Format("{0}", currline + 1+4);
                m_btnRow5.Text = temp;
            }
            catch(Exception)
            {
            }
            return true;
        }
    /// <summary>
    /// Paints the ruler panel light gray. In fixed-width mode it draws a baseline 14 pixels above
    /// the bottom with one tick per character, all shifted by the scroll offset. Ticks are longer
    /// every 5, and every 10 they are thicker and labelled with the count. It then draws a vertical
    /// line with a small triangle at each column break.
    /// </summary>
    bool DisplayDragBar(ref System.Windows.Forms.PaintEventArgs e)
    {
        int i, lim, clientwidth, clientheight, limit;
        double pos, barposy = 0, tickend;
        
        SolidBrush black = new SolidBrush( Color.Black );
        SolidBrush gray = new SolidBrush( Color.LightGray );
        Pen pen = new Pen(Color.Black);
        pen.Width = 1;
        PointF[] pts = new PointF[3];
        PointF dispt = new PointF(0, 0), pt, pt1;
        string temp;

        System.Drawing.Rectangle rect = e.ClipRectangle;
        clientwidth = rect.Width;
        clientheight = rect.Height;
        
        
        e.Graphics.FillRectangle( gray, 0, 0, clientwidth, clientheight);
        barposy = (clientheight - 14);

        pt = new PointF(5,(float) barposy ); 
        pt1 = new PointF(clientwidth,(float) barposy );

        if (m_textopts.delimtype == (int)DelimitType.FIX)
        {
            e.Graphics.DrawLine( pen, pt, pt1);
            // Widens the tick loop by the scrolled width so ticks still reach the right edge after
            // scrolling. Ticks that land left of the panel are clipped.
            limit = clientwidth + m_currhoriz * m_charwidth;
            pt = pt1;
            for (i = 0, lim = 0; i < limit; i+=m_charwidth, lim++)
            {
                pos = i + 5;
                pos -= (m_currhoriz*m_charwidth);
                pt.X = (float)pos;  pt.Y = (float)barposy;
                // Every tenth tick is drawn 2 pixels wide and labelled, and then the pen goes back
                // to 1 pixel.
                if (lim % 10 == 0)
                {
                    tickend = barposy - 4;
                    pen.Width = 2;
                }
                else if (lim % 10 == 5)
                    tickend = barposy - 4;
                else
                    tickend = barposy - 2;
                pt1.X = (float)pos; 
                pt1.Y = (float)tickend;
                e.Graphics.DrawLine( pen, pt, pt1);

                if (lim%10==0)
                {
                    if (lim != 0)
                    {
                        dispt.X = (float) pos; dispt.Y = (float)(barposy - 20);
                        temp = string.Format("{0}", lim);
                        e.Graphics.DrawString( temp, m_font, black, dispt);
                    }
                    pen.Width = 1;
                }
            }
        }

        if (m_textopts.delimtype == (int)DelimitType.DELIMIT)
        {
            lim = m_textopts.NumberOfImportColumns(ref m_fp);
        }
        else
        {
            lim = m_textopts.fixedlines.Count;
        }

        for (i = 0; i < lim; i++ )
        {
            if (m_textopts.delimtype == (int)DelimitType.DELIMIT)
            {
                pos = 5 + m_charwidth*((int)m_delimcols[i]-m_currhoriz);
            }
            else
            {
                pos = 5 + m_charwidth * ((int)m_textopts.fixedlines[i]-m_currhoriz);
            }
            pt.X = (float)pos; pt.Y = (float)barposy;
            pt1.X = (float)pos; pt1.Y = (float)clientheight;
            e.Graphics.DrawLine( pen, pt, pt1);
            // Triangle pointing up at the break: its tip is one pixel below the baseline, and its
            // base is 4 pixels lower and 8 wide.
            pts[0].X = (float)pos; pts[0].Y = (float)(barposy + 1);
            pts[1].X = (float)(pos + 4); pts[1].Y = (float)(barposy + 4);
            pts[2].X = (float)(pos - 4); pts[2].Y = (float)(barposy + 4);
            e.Graphics.FillPolygon(black, pts);
        }


        return true;
    }
    /// <summary>
    /// Moves the selected break (m_dragline) to the pointer's character column once the pointer is
    /// more than 5 pixels from the break's current place. A break dragged to or past either edge of
    /// the ruler is removed. Otherwise it is swapped with its neighbours until fixedlines is
    /// ascending again, and m_dragline follows it to its new index.
    /// </summary>
    bool DragFixedBar(int ptx)
    {
        bool bret = true, done;
        int clientwidth, clientheight, linex, temp, realpt;

        Rectangle rect = this.m_canRuler.ClientRectangle;
        clientwidth = rect.Width;
        clientheight = rect.Height;

        // Removes the 5-pixel margin; adding the scrolled width below turns ptx into a pixel
        // position in unscrolled text.
        ptx -= 5;

        linex = m_currhoriz*m_charwidth;
        if (m_dragline == -1)
            return bret;

        temp = m_charwidth * (int)m_textopts.fixedlines[m_dragline];

        ptx += linex;
        // The 5-pixel dead zone keeps small pointer jitter from moving the break.
        if (System.Math.Abs(temp - ptx) > 5 && m_dragline!=-1)
        {
            // Integer division snaps to a character column. For example, ptx 130 with 12-pixel
            // characters gives column 10.
            m_textopts.fixedlines[m_dragline] = ptx/m_charwidth;
            // The edge test uses unscrolled pixels: a break at or left of the first visible
            // column, or at or past the panel's right edge, is removed.
            if ((ptx >= clientwidth+linex) || ptx <= (linex))
            {
                m_textopts.fixedlines.RemoveAt(m_dragline);
                m_dragline = -1;
                return true;
            }
            else
            {
                done = false;
                // Bubbles the moved break into place so fixedlines stays sorted, since painting
                // and SaveData read it as ascending column boundaries.
                while(!done)
                {
                    if (m_dragline < m_textopts.fixedlines.Count - 1 && (int)m_textopts.fixedlines[m_dragline] > (int)m_textopts.fixedlines[m_dragline + 1])
                    {
                        //Moveup
                        realpt = (int)m_textopts.fixedlines[m_dragline + 1];
                        m_textopts.fixedlines[m_dragline + 1] = m_textopts.fixedlines[m_dragline];
                        m_textopts.fixedlines[m_dragline] = realpt;
                        m_dragline++;
                    }
                    else if (m_dragline >0 && (int)m_textopts.fixedlines[m_dragline] < (int)m_textopts.fixedlines[m_dragline - 1])
                    {
                        realpt = (int)m_textopts.fixedlines[m_dragline-1];
                        //Move down
                        m_textopts.fixedlines[m_dragline-1] = m_textopts.fixedlines[m_dragline];
                        m_textopts.fixedlines[m_dragline] = realpt;
                        m_dragline--;
                    }
                    else
                        done = true;
                }
            }
        }
        return bret;
    }
    /// <summary>
    /// Handles a click on the ruler in fixed-width mode. A click within 5 pixels of an existing
    /// break selects it for dragging, and a double click there removes it. A click elsewhere
    /// inserts a new break at that character column in sorted order. Afterwards, one of any pair of
    /// equal neighbouring breaks is dropped. Returns false when the click lies outside the ruler or
    /// no insert position was found.
    /// </summary>
    bool EditFixedBar(int ptx, bool dblclick)
    {
        bool bret = false;
        bool bfound = true;
        int n, clientwidth, pos = 0, pertemp;
        Rectangle rect = this.m_canRuler.ClientRectangle;
        clientwidth = rect.Width;

        ptx -= 5;

        // Ignores clicks in the left margin or past the panel's width.
        if (ptx < 0 || ptx > clientwidth)
            return false;

        //Adjust for user scolled portion
        pos = m_currhoriz * m_charwidth;
        ptx += pos;
        for (n = 0; n < m_textopts.fixedlines.Count && !bret; n++)
        {
            //Get posn of the fixed line
            pertemp = m_charwidth * (int)m_textopts.fixedlines[n];
            // If several breaks are within 5 pixels, the first one matched wins, because setting
            // bret ends the loop.
            if (System.Math.Abs(pertemp - ptx)<5)
            {
                pos = n;
                m_dragline = n;
                bret = true;
            }
        }

        //Remove a line if needed and return (this one found a line).
        if (bret)
        {
            // A double click removes the break and resets m_dragline to -1, so no drag follows.
            if (dblclick)
            {
                m_textopts.fixedlines.RemoveAt(m_dragline);
                m_dragline = -1;
                return true;
            }

        }
        //no line selected means we are adding a new one
        if (!bret)
        {
            //Add in front when there are no lines or the pointer is before the first one
            if (m_textopts.fixedlines.Count ==0 ||ptx < ((int)m_textopts.fixedlines[0]*m_charwidth))
            {
                // Insert index is 0 before all breaks, Count after all of them, or between the
                // pair that brackets the pointer. Example: breaks [5, 20] and a click at column 10
                // insert at index 1, giving [5, 10, 20].
                pos = 0;
            
            }
            else if (ptx> ((int)m_textopts.fixedlines[m_textopts.fixedlines.Count-1]*m_charwidth))
            {
            //try to add to end of list
                pos = m_textopts.fixedlines.Count;
            }
            else
            {
                for (n = 0; n < m_textopts.fixedlines.Count-1 && !bret; n++)
                {
                    if (ptx >= ((int)m_textopts.fixedlines[n]*m_charwidth) && ptx <= ((int)m_textopts.fixedlines[n + 1]*m_charwidth))
                    {
                        bret = true;
                        pos = n + 1;
                    }
                }
                //checked already see if pointer is before or after any fixedlines
                if (!bret)
                    return false;
            }
            // Stored as a character column, which is the pointer pixel divided by the character
            // width.
            m_textopts.fixedlines.Insert(pos, ptx/m_charwidth);
        }
        //Check for overlapping positions, no duplicates allowed
        pos = -1;
        // A new break on a column already taken lands next to its twin, so one pass finds it. Only
        // the last such pair found loses an entry.
        for (n = 0; n < m_textopts.fixedlines.Count-1; n++)
        {
            if ((int)m_textopts.fixedlines[n] == (int)m_textopts.fixedlines[n + 1])
            {
                pos = n;
            }
        }
        if (pos >= 0)
        {
            m_textopts.fixedlines.RemoveAt(pos);
        }
        // Reaching here returns true, whether a break was selected or inserted.
        return bfound;
     }
    /// <summary>
    /// Lays the delimited preview rows out in aligned columns: each row's fields, read with the
    /// current options, are padded to the widest field of their column plus one space, and
    /// m_delimcols gets the character offset of the space that separates each pair of columns.
    /// Fixed-width text is left as read.
    /// </summary>
    private void FormatPreviewDelimText()
    {
        m_delimcols = new ArrayList();
        // Fixed-width mode keeps the raw lines and leaves m_delimcols empty.
        if (m_textopts.delimtype != (int)DelimitType.DELIMIT)
            return;

        ArrayList rows = new ArrayList();
        ArrayList widths = new ArrayList();
        for (int i = 0; i < m_textlines.Length; i++)
        {
            ArrayList fields = new ArrayList();
            string curstring = m_textlines[i] == null ? "" : m_textlines[i];
            string returnstr = "";
            // Reads column after column until ReadColumn returns false. Stripping the qualifier
            // first makes the widths count the text without quotes.
            for (int col = 0; m_textopts.ReadColumn("", ref curstring, ref returnstr, col); col++)
            {
                if (m_textopts.qualifier != 0)
                    m_textopts.RemoveTextQualifier(ref returnstr, m_textopts.qualifier);
                fields.Add(returnstr);
                if (widths.Count <= col)
                    widths.Add(0);
                // widths holds the longest field seen in each column across all five rows.
                widths[col] = System.Math.Max((int)widths[col], returnstr.Length);
            }
            rows.Add(fields);
        }

        for (int i = 0; i < rows.Count; i++)
        {
            ArrayList fields = (ArrayList)rows[i];
            // Rows that yield no fields keep their original text.
            if (fields.Count == 0)
                continue;
            string line = "";
            for (int col = 0; col < fields.Count; col++)
                line += ((string)fields[col]).PadRight((int)widths[col] + 1);
            m_textlines[i] = line.TrimEnd();
        }

        // Separator offsets: widths 4, 3 and 6 put the separating spaces at 4 and 8, so
        // m_delimcols becomes [4, 8].
        int offset = 0;
        for (int col = 0; col < widths.Count - 1; col++)
        {
            offset += (int)widths[col];
            m_delimcols.Add(offset);
            offset++;
        }
        // The painters draw one break per column counted in the file, which may hold more
        // columns than these preview rows.
        int needed = m_textopts.NumberOfImportColumns(ref m_fp) - 1;
        while (m_delimcols.Count < needed)
            m_delimcols.Add(offset);
    }
    /// <summary>
    /// Each repaint re-reads the five lines from the stream, reformats them and redraws, so a plain
    /// Invalidate shows any option change. The scroll bar is then resized to the reformatted
    /// lengths.
    /// </summary>
    private void PaintCanvasData(object sender, System.Windows.Forms.PaintEventArgs e)
    {
        GetPreviewText();
        FormatPreviewDelimText();
        DisplayPreviewText(ref e);
        SetUpHorizScrollBar(true);
    }
    private void PaintCanvasRuler(object sender, System.Windows.Forms.PaintEventArgs e)
    {
        DisplayDragBar(ref e);
    }
    /// <summary>
    /// In fixed-width mode a press on the ruler selects or adds a break, or removes one on a double
    /// click. It also records the press point for drag detection.
    /// </summary>
    private void CanvasButtonDownRuler(object sender, System.Windows.Forms.MouseEventArgs e)
    {
        if (m_textopts.delimtype == (int)DelimitType.FIX)
        {
            Point point = new Point(e.X, e.Y);

            m_mouseDownLocation = point;
            // e.Clicks is 2 on the second press of a double click.
            int clicks = e.Clicks;
            bool editfixedbarparam = false;
            if (clicks == 2)
                editfixedbarparam = true;
            else
                editfixedbarparam = false;

            EditFixedBar(point.X, editfixedbarparam);
            m_canData.Invalidate();
            m_canRuler.Invalidate();
        }
    }
    private void CanvasButtonUpRuler(object sender, System.Windows.Forms.MouseEventArgs e)
    {
        // Releasing the button ends any drag.
        if (m_textopts.delimtype == (int)DelimitType.FIX)
        {
            m_dragline = -1;
        }
    }

    /// <summary>
    /// Guesses fixed-width breaks from line firstrow of the file, with one break at the first space
    /// or tab of each run of blanks after the first character. Example: "ab  cd e" gives breaks at
    /// 2 and 6. It reads with a new reader from the stream's current position and rewinds the
    /// stream to 0 afterwards.
    /// </summary>
    bool SetUpDefaultFixedCols()
    {
        m_textopts.fixedlines.Clear();

        string str = "";

        StreamReader pFile = new StreamReader(m_fp);
        int i;
        for (i = 0; i < m_textopts.firstrow; i++)
        {
            str = pFile.ReadLine();
        }

        // A file with fewer than firstrow lines leaves str null, which gives no breaks.
        int len = str == null ? 0 : str.Length;
        for (i = 0; i < len; i++)
        {
            if (i != 0)
            {
                if (str[i] == '\t' || str[i] == ' ')
                {
                    m_textopts.fixedlines.Add(i);
                    for (; (i + 1) < len && (str[i + 1] == '\t' || str[i + 1] == ' '); i++)
                    {
                    }
                }
            }
        }
        m_fp.Position = 0;
        return true;
    }
    /// <summary>
    /// Builds the data handed to Page2: a list of columns, each a list of cell strings, one per
    /// row. It skips the lines before firstrow and loads up to 20 non-empty rows. It then extracts
    /// columns one at a time until NumberOfImportColumns is reached or no row yields a value. The
    /// stream position is saved and restored around the read.
    /// </summary>
    bool SaveData()
    {
        int i, j;
        int currcolumn = 0;
        long pos;
        ArrayList currData, alldata, rowdata;

        string str = "", returnstr = "";
        string str2;
        bool bwritten, done = false;

        pos = m_fp.Position;
        m_fp.Position = 0;
        StreamReader pFile = new StreamReader(m_fp);

        // firstrow is 1-based, so firstrow - 1 lines are skipped. With firstrow 3, the first two
        // lines are passed over.
        for (i = 0; i < m_textopts.firstrow - 1; i++)
        {
            str = pFile.ReadLine();
        }

        //load up 20 rows max
        alldata = new ArrayList();
        rowdata = new ArrayList();
        // The cap also stops at the number of lines left after the skip, and empty lines are
        // dropped, so fewer than 20 rows may remain.
        for (i = 0; i < 20 && i < (m_textopts.numlines - (m_textopts.firstrow - 1)); i++)
        {
            str2 = pFile.ReadLine();
            if (str2!=null && str2.Length>0)
                rowdata.Add(str2);
        }

        int curr = 0;
        while (!done && currcolumn < m_textopts.NumberOfImportColumns(ref m_fp))
        {
            currData = new ArrayList();
            bwritten = false;
            for (i = 0; i < rowdata.Count; i++)
            {
                if (m_textopts.delimtype == (int)DelimitType.DELIMIT)
                {
                    str = (string)rowdata[i];
                    // curr is 0 for the first column and -1 for every later one. The updated str
                    // is stored back into the row, so the next pass reads from it.
                    if (m_textopts.ReadColumn("", ref str, ref returnstr, curr) == true)
                    {
                        rowdata[i] = str;
                        bwritten = true;
                        str = returnstr;
                        str.Replace("\"", "");
                        // An empty field is stored as a single space.
                        if (str.Length == 0)
                            returnstr = " ";
                        if (m_textopts.qualifier != 0)
                            m_textopts.RemoveTextQualifier(ref returnstr, m_textopts.qualifier);
                        currData.Add(returnstr);
                    }
                    else
                    {
                        // Rows with no value for this column get an empty cell, which keeps every
                        // column the same length.
                        currData.Add("");
                    }
                }
                else
                {
                    returnstr = "";
                    int realmin = 0;
                    str = (string)rowdata[i];
                    
                    int fixedlinecount = str.Length;

                    // Column n spans from break n-1 to break n, with the first column starting at
                    // 0 and the last running to the end of the line. Example: breaks [5, 12] split
                    // "abcdefghijklmnop" into "abcde", "fghijkl" and "mnop".
                    if (m_textopts.fixedlines.Count > 0)
                    {
                        if (currcolumn == 0)
                        {
                            fixedlinecount = (int)m_textopts.fixedlines[currcolumn];
                        }
                        else if (currcolumn == m_textopts.fixedlines.Count)
                        {
                            realmin = (int)m_textopts.fixedlines[currcolumn - 1];
                        }
                        else
                        {
                            realmin = (int)m_textopts.fixedlines[currcolumn - 1];
                            fixedlinecount = (int)m_textopts.fixedlines[currcolumn];
                        }
                    }
                    for (j = realmin; j < fixedlinecount && j < str.Length; j++)
                    {
                        returnstr += (char)str[j];
                    }
                    // Empty fixed-width cells also become a single space.
                    if (returnstr.Length == 0)
                        returnstr += " ";
                    bwritten = true;
                    currData.Add( returnstr);
                }
            }
            curr = -1;
            if (bwritten == true)
            {
                alldata.Add(currData);
                currcolumn++;
            }

            // A pass in which no row produced a value ends the loop, even before the column count
            // is reached.
            if (bwritten == false)
                done = true;

        } //while

        // Page2 gets the columns and the shared options before it is shown.
        m_arguments.Page2.SetData(alldata);
        m_arguments.Page2.SetTextOpts(ref m_textopts);

        m_fp.Position = pos;

		m_data = alldata;
    return true;
    }
    /// <summary>
    /// Stores the stream, file name, options and arguments; nothing is read until the form loads.
    /// It must be called before the form is shown, because OnInitDialog opens a_filename and
    /// previewing and SaveData read fp and use a_args.Page2.
    /// </summary>
    public void SetData(ref FileStream fp, string a_filename, ref ArcHydroGW.ArcHydro.Import.EWizTextOpts a_textopts, ref ArcHydro.Import.textimportwizargs a_args)
		{
        m_fp = fp;
        m_filename = a_filename;
        m_textopts = a_textopts;
        m_arguments = a_args;
		}
 
        private void CanvasDragRuler(object sender, System.Windows.Forms.DragEventArgs e)
        {
            // In fixed-width mode a drag over the ruler moves the selected break to the event's X
            // and repaints both panels.
            if ( m_textopts.delimtype == (int)DelimitType.FIX)
            {
                Point point = new Point(e.X, e.Y);
                DragFixedBar(point.X );
                m_canData.Invalidate();
                m_canRuler.Invalidate();
            }
        }
        private void CanvasMouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {


            // While the left button is held, moving more than one character width from the press
            // point drags the selected break. DragFixedBar does nothing when no break is selected.
            if (e.Button==MouseButtons.Left)
            {
                if (System.Math.Abs(m_mouseDownLocation.X - e.X) > m_charwidth)
                {
                    DragFixedBar(e.X);
                    m_canData.Invalidate();
                    m_canRuler.Invalidate();
                }
            }
        }
        private void OnSpnScroll(object sender, System.EventArgs e)
        {
            // The spinner sets the 1-based start row, and the repaint recolours the skipped and
            // heading rows.
            int firstrow = (int) m_edtStartRow.Value;
            m_textopts.firstrow = firstrow;
            m_canData.Invalidate();

            return ;
        }
        //properties
        public ESRI.ArcGIS.Framework.IApplication Application 
        { 
            get { return m_application; }
            set { m_application = value; }
        }
        public ArrayList Data
        {
            // Null until SaveData has run.
            get { return m_data; }
        }
        public ArcHydro.Import.EWizTextOpts TextOpts
        {
            get
            {
                return m_textopts;
            }
        }

        /// <summary>
        /// Runs on every close, including after Cancel or Next sets DialogResult, so Page2 always
        /// receives the latest data.
        /// </summary>
        private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            SaveData();
        }
        /// <summary>
        /// Hands the data to Page2, hides this page and shows Page2 modally. An OK or Cancel result
        /// becomes this form's result, which closes it. Any other result rewinds the stream and
        /// reloads this page.
        /// </summary>
        private void OnClickNext(object sender, EventArgs e)
        {
            SaveData();
            this.Visible = false;
            DialogResult result = m_arguments.Page2.ShowDialog();
            if (result == DialogResult.OK)
            {
                this.DialogResult = DialogResult.OK;
                m_arguments.Output = m_arguments.Page2.Output;
                // Page2's output and HydroID choice are copied only on OK.
                m_AssignHydroID = m_arguments.Page2.AssignHydroID;
            }
            else if (result == DialogResult.Cancel)
            {
                this.DialogResult = DialogResult.Cancel;
            }
            else
            {
                m_fp.Position = 0; // Rewind the file.
                this.Visible = true;
                // OnInitDialog resets the start row and controls, and its OnSetActive call
                // rebuilds the preview.
                OnInitDialog(sender, e);
            }
        }
        private void OnClickCancel(object sender, EventArgs e)
        {
            // Setting DialogResult closes a modal form, which also runs OnFormClosing.
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
        }

        public void GetTextOptsAndArgs(ref ArcHydro.Import.EWizTextOpts a_textopts, ref Import.textimportwizargs a_args)
        {
            // Hands back the current options and arguments through the ref parameters.
            a_textopts = m_textopts;
            a_args = m_arguments;
        }

        public bool AssignHydroID
        {
            get { return m_AssignHydroID; }
        }

        
    }
}
