/*
 * A dialog for arrow settings (spacing, an optional fixed length and head symbol size) that passes
 * them to one FlowDirectionEngine, which draws or clears the flow direction arrows. The fields
 * hold the settings between uses. OnLoad copies the fields into the controls and then into the
 * engine. Generate and Quit read the controls into the engine through UpdateEngineParameters. Quit
 * also copies the engine's values back into the fields and closes the dialog with OK. Clear asks
 * the engine for a fresh graphics layer and a redraw.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ArcHydroGW.ArcHydro.FlowDirection;
using ArcHydroGW.Controls;


namespace ArcHydroGW.ArcHydro.Forms
{
	/// <summary>
    /// Dialog for generating and clearing flow direction arrows on the map.
	/// </summary>
    public class FormFlowDirectionEditor : System.Windows.Forms.Form
	{
	
		private ESRI.ArcGIS.Framework.IApplication m_application;
		/// <summary>
		/// Tracks the checkbox; OnLoad reads it to restore the check state and the length box's
		/// enabled state.
		/// </summary>
		bool m_bSpecifyLength;
		int m_nSpacing;
		double m_dLength;
		double m_dSymbolSize;
		/// <summary>
		/// Created once per dialog; every Generate, Clear and Quit goes through this instance.
		/// </summary>
		FlowDirection.FlowDirectionEngine m_Engine;
		
        #region Constructor, Destructor methods

        public FormFlowDirectionEditor(ESRI.ArcGIS.Framework.IApplication a_app)
		{
			InitializeComponent();
			m_application = a_app;
			m_bSpecifyLength = false;
			CenterToParent();
			// Must stay at least 1: the spacing spinner's Minimum is 1, and assigning a smaller
			// Value throws.
			m_nSpacing = 1;
			m_dLength = 1;
			m_dSymbolSize = 5;
			m_Engine = new FlowDirectionEngine(m_application);
		}

		~FormFlowDirectionEditor()
		{
			if (!(m_application == null))
			{
				// The application object is shared with the host; only this reference is dropped.
				m_application = null;
			}
		}
        #endregion

        /// <summary>
        /// Copies the engine's values back into the fields so OnLoad can put the last settings back
        /// into the controls.
        /// </summary>
        private void OnBtnQuit(object sender, System.EventArgs e)
		{
			// Update Property variables
			//
			UpdateEngineParameters();
			m_bSpecifyLength = m_Engine.SpecifiedLength;
			m_nSpacing = m_Engine.Spacing;
			m_dLength = m_Engine.Length;
			m_dSymbolSize = m_Engine.SymbolSize;

			// return value to stop the message pump
			DialogResult = DialogResult.OK;
		}

		private void OnBtnGenerate(object sender, System.EventArgs e)
		{
			UpdateEngineParameters();
			// The parameters are copied just before Execute, so any edits made since the last run
			// take effect without a separate apply step.
			m_Engine.Execute();
		}

		private void OnBtnClear(object sender, System.EventArgs e)
		{
			// The old layer is replaced rather than emptied, and the redraw is needed for the
			// arrows to leave the screen.
			m_Engine.DeleteCurrentAndCreateNewGraphicsLayer();
			m_Engine.RedrawMap();
		}

		/// <summary>
		/// Unchecking only disables the length box and keeps its value; the engine ignores the
		/// value because SpecifiedLength is false.
		/// </summary>
		private void OnTogSpecifyLength(object sender, System.EventArgs e)
		{
			if (togSpecifyLength.Checked)
			{
				this.edtLength.Enabled = true;
				m_bSpecifyLength = true;
			}
			else
			{
				this.edtLength.Enabled = false;
				m_bSpecifyLength = false;
			}
		}
		

		private void OnLoad(object sender, System.EventArgs e)
		{
			// Setting Checked from code does not raise Click, so OnTogSpecifyLength is called
			// directly below to bring the length box's enabled state and m_bSpecifyLength into
			// line.
			if (m_bSpecifyLength == true)
			{
				togSpecifyLength.Checked = true;
			}
			else
			{
				togSpecifyLength.Checked = false;
			}
			OnTogSpecifyLength(sender, e);
			
			this.edtLength.Text = this.m_dLength.ToString();
			// The NumEditBox value is a float, so the double field is narrowed here and a later
			// round trip may not give back the exact double.
			this.edtLength.Value = (float)m_dLength;
			this.edtHeadSize.Text = this.m_dSymbolSize.ToString();
			this.edtHeadSize.Value = (float)m_dSymbolSize;
			// m_nSpacing comes from the engine after Quit; a value outside the spinner's 1 to 100
			// range would throw here.
			this.spinArrowSpacing.Value = m_nSpacing;

			// Pushes the restored values into the engine so a Generate right after opening uses
			// what the dialog shows.
			UpdateEngineParameters();
		}


		/// <summary>
		/// Length is always copied, even when the box is disabled; SpecifiedLength tells the engine
		/// whether to use it.
		/// </summary>
		private void UpdateEngineParameters()
		{
			// Guards against a control event arriving before the constructor has created the
			// engine.
			if (m_Engine == null) return;
			m_Engine.SpecifiedLength = togSpecifyLength.Checked;
			// The spinner uses the default of no decimal places and a Maximum of 100, so the cast
			// yields a whole number from 1 to 100.
			m_Engine.Spacing	= (int)spinArrowSpacing.Value;
			m_Engine.Length		= edtLength.Value;
			m_Engine.SymbolSize = edtHeadSize.Value;
		}



		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// disposing is false on the finalizer path, where the container is not touched.
			if( disposing )
			{
				if (components != null) 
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
			this.components = new System.ComponentModel.Container();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.edtHeadSize = new ArcHydroGW.Controls.NumEditBox();
			this.txtHeadSize = new System.Windows.Forms.Label();
			this.edtLength = new ArcHydroGW.Controls.NumEditBox();
			this.txtLength = new System.Windows.Forms.Label();
			this.togSpecifyLength = new System.Windows.Forms.CheckBox();
			this.spinArrowSpacing = new System.Windows.Forms.NumericUpDown();
			this.txtArrowSpacing = new System.Windows.Forms.Label();
			this.btnClear = new System.Windows.Forms.Button();
			this.toolTipClear = new System.Windows.Forms.ToolTip(this.components);
			this.btnGenerate = new System.Windows.Forms.Button();
			this.toolTipGenerate = new System.Windows.Forms.ToolTip(this.components);
			this.btnQuit = new System.Windows.Forms.Button();
			this.groupBox1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.spinArrowSpacing)).BeginInit();
			this.SuspendLayout();
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.edtHeadSize);
			this.groupBox1.Controls.Add(this.txtHeadSize);
			this.groupBox1.Controls.Add(this.edtLength);
			this.groupBox1.Controls.Add(this.txtLength);
			this.groupBox1.Controls.Add(this.togSpecifyLength);
			this.groupBox1.Controls.Add(this.spinArrowSpacing);
			this.groupBox1.Controls.Add(this.txtArrowSpacing);
			this.groupBox1.Location = new System.Drawing.Point(12, 12);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(268, 145);
			this.groupBox1.TabIndex = 0;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Arrow Properties";
			// 
			// edtHeadSize
			// 
			this.edtHeadSize.Location = new System.Drawing.Point(142, 107);
			this.edtHeadSize.MaxVal = 3.402823E+38F;
			this.edtHeadSize.MinVal = 0F;
			this.edtHeadSize.Name = "edtHeadSize";
			this.edtHeadSize.Size = new System.Drawing.Size(120, 20);
			this.edtHeadSize.TabIndex = 6;
			this.edtHeadSize.ToValidate = ArcHydroGW.Controls.ValidateType.Float;
			this.edtHeadSize.Value = 0F;
			// 
			// txtHeadSize
			// 
			this.txtHeadSize.AutoSize = true;
			this.txtHeadSize.Location = new System.Drawing.Point(10, 107);
			this.txtHeadSize.Name = "txtHeadSize";
			this.txtHeadSize.Size = new System.Drawing.Size(93, 13);
			this.txtHeadSize.TabIndex = 5;
			this.txtHeadSize.Text = "Head Symbol Size";
			// 
			// edtLength
			// 
			this.edtLength.Location = new System.Drawing.Point(142, 73);
			this.edtLength.MaxVal = 3.402823E+38F;
			this.edtLength.MinVal = 0F;
			this.edtLength.Name = "edtLength";
			this.edtLength.Size = new System.Drawing.Size(120, 20);
			this.edtLength.TabIndex = 4;
			this.edtLength.ToValidate = ArcHydroGW.Controls.ValidateType.Float;
			this.edtLength.Value = 0F;
			// 
			// txtLength
			// 
            this.txtLength.AutoSize = true;
			this.txtLength.Location = new System.Drawing.Point(32, 73);
			this.txtLength.Name = "txtLength";
            this.txtLength.Size = new System.Drawing.Size(40, 13);
            this.txtLength.TabIndex = 3;
			this.txtLength.Text = "Length";
			// 
			// togSpecifyLength
			// 
			this.togSpecifyLength.AutoSize = true;
			this.togSpecifyLength.Location = new System.Drawing.Point(10, 49);
			this.togSpecifyLength.Name = "togSpecifyLength";
            this.togSpecifyLength.Size = new System.Drawing.Size(127, 17);
            this.togSpecifyLength.TabIndex = 2;
            this.togSpecifyLength.Text = "Specify Arrow Length";
            this.togSpecifyLength.UseVisualStyleBackColor = true;
			this.togSpecifyLength.Click += new System.EventHandler(this.OnTogSpecifyLength);
			// 
			// spinArrowSpacing
			// 
			this.spinArrowSpacing.Location = new System.Drawing.Point(142, 20);
			this.spinArrowSpacing.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
			this.spinArrowSpacing.Name = "spinArrowSpacing";
			this.spinArrowSpacing.Size = new System.Drawing.Size(120, 20);
			this.spinArrowSpacing.TabIndex = 1;
			this.spinArrowSpacing.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
			// 
			// txtArrowSpacing
			// 
			this.txtArrowSpacing.AutoSize = true;
			this.txtArrowSpacing.Location = new System.Drawing.Point(7, 20);
			this.txtArrowSpacing.Name = "txtArrowSpacing";
            this.txtArrowSpacing.Size = new System.Drawing.Size(76, 13);
            this.txtArrowSpacing.TabIndex = 0;
			this.txtArrowSpacing.Text = "Arrow Spacing";
			// 
			// btnClear
			// 
			this.btnClear.Location = new System.Drawing.Point(13, 164);
			this.btnClear.Name = "btnClear";
			this.btnClear.Size = new System.Drawing.Size(75, 23);
			this.btnClear.TabIndex = 1;
			this.btnClear.Text = "Clear";
			this.toolTipClear.SetToolTip(this.btnClear, "Clears Flow Direction Arrows on the Map");
			this.btnClear.UseVisualStyleBackColor = true;
			this.btnClear.Click += new System.EventHandler(this.OnBtnClear);
            
			// 
			// btnGenerate
			// 
			this.btnGenerate.Location = new System.Drawing.Point(108, 163);
			this.btnGenerate.Name = "btnGenerate";
			this.btnGenerate.Size = new System.Drawing.Size(75, 23);
			this.btnGenerate.TabIndex = 2;
			this.btnGenerate.Text = "Generate";
			this.toolTipGenerate.SetToolTip(this.btnGenerate, "Generates a new set of Flow Direction Arrows based on the parameters in the dialog"+
					"");
			this.btnGenerate.UseVisualStyleBackColor = true;
			this.btnGenerate.Click += new System.EventHandler(this.OnBtnGenerate);
			
			// 
			// btnQuit
			// 
			this.btnQuit.Location = new System.Drawing.Point(204, 163);
			this.btnQuit.Name = "btnQuit";
			this.btnQuit.Size = new System.Drawing.Size(75, 23);
			this.btnQuit.TabIndex = 3;
			this.btnQuit.Text = "Quit";
			this.btnQuit.UseVisualStyleBackColor = true;
			this.btnQuit.Click += new System.EventHandler(this.OnBtnQuit);
			// 
			// FormFlowDirectionEditor
			// 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(292, 199);
			this.Controls.Add(this.btnQuit);
			this.Controls.Add(this.btnGenerate);
			this.Controls.Add(this.btnClear);
			this.Controls.Add(this.groupBox1);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FormFlowDirectionEditor";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Flow Direction Editor";
			this.Load += new System.EventHandler(this.OnLoad);
			this.groupBox1.ResumeLayout(false);
			this.groupBox1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.spinArrowSpacing)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Holds the two tooltips created in InitializeComponent, so Dispose releases them with the
		/// form.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.CheckBox togSpecifyLength;
		private System.Windows.Forms.NumericUpDown spinArrowSpacing;
		private System.Windows.Forms.Label txtArrowSpacing;
		private System.Windows.Forms.Label txtLength;
		private ArcHydroGW.Controls.NumEditBox edtHeadSize;
		private System.Windows.Forms.Label txtHeadSize;
		private ArcHydroGW.Controls.NumEditBox edtLength;
		private System.Windows.Forms.Button btnClear;
		private System.Windows.Forms.ToolTip toolTipClear;
		private System.Windows.Forms.Button btnGenerate;
		private System.Windows.Forms.ToolTip toolTipGenerate;
		private System.Windows.Forms.Button btnQuit;
	}
}
