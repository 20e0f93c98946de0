/*
 * Collects the address and port of a PACS Service on a wizard page and tracks whether that pair
 * has passed a connectivity check. The address and port properties turn the two text boxes into
 * values with fallbacks ("localhost" and 10100). Any edit to either box clears a private tested
 * flag. The test button passes the box text to
 * ApplicationFramework.KeyManager.CheckServerConnection and sets the flag only when that call
 * returns without throwing. IsPacsServiceValidated combines a non-blank address with that flag, so
 * the page counts as validated only if the host has set ApplicationFramework and the user has run
 * a test after the last edit.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Wizard
{
    public class PacsServiceWizardPageControl : UserControl
    {
        private IContainer components = null;
        private TableLayoutPanel pacsServiceTableLayoutPanel;
        private Label pacsServiceBlurbLabel;
        private Label pacsServiceAddressLabel;
        private Label pacsServicePortLabel;
        private TextBox pacsServiceAddressTextBox;
        private TextBox pacsServicePortTextBox;
        private Button pacsServiceTestButton;

        /// <summary>
        /// Must be set by the host page before the test button can do anything; while it is null a
        /// click returns without testing. The two attributes keep this and the other runtime-only
        /// properties out of the designer's property window and its generated code.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public IApplicationFramework ApplicationFramework { get; set; }

        /// <summary>
        /// Becomes true only after CheckServerConnection returns normally, and either text box's
        /// TextChanged handler sets it back to false. Text assigned through the address or port
        /// setters also raises TextChanged, so it clears the flag too.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        private bool IsPacsServiceConnectivityTested { get; set; }

        /// <summary>
        /// Needs both a non-blank trimmed address and a passed test; an address of only spaces
        /// gives false even after a successful test.
        /// </summary>
        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public bool IsPacsServiceValidated => !String.IsNullOrWhiteSpace (PacsServiceAddress) && IsPacsServiceConnectivityTested;

        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public string PacsServiceAddress
        {
            // Returns the trimmed text, so "  pacs01  " reads as "pacs01"; the box itself keeps
            // the spaces.
            get { return pacsServiceAddressTextBox.Text.Trim (); }
            // A null, empty or whitespace value is replaced by "localhost"; any other value is
            // stored as given, without trimming.
            set { pacsServiceAddressTextBox.Text = !String.IsNullOrWhiteSpace (value) ? value : "localhost"; }
        }

        [Browsable (false)]
        [DesignerSerializationVisibility (DesignerSerializationVisibility.Hidden)]
        public int PacsServicePort
        {
            get
            {
                ushort port;

                // Empty text, or text beyond the ushort range such as "70000", fails the parse and
                // yields the default 10100; "0" parses and is returned as 0, and "8080" returns
                // 8080.
                if (!ushort.TryParse (pacsServicePortTextBox.Text, out port))
                    return 10100;
                else
                    return port;
            }
            set
            {
                // Only 1 through 65534 are written as given; 0, negatives and 65535 are written as
                // "10100". For example, 8080 becomes "8080" and -1 becomes "10100".
                pacsServicePortTextBox.Text = Convert.ToString (value > 0 && value < ushort.MaxValue ? value : 10100);
            }
        }

        public PacsServiceWizardPageControl ()
        {
            InitializeComponent ();
        }

        /// <summary>
        /// PacsServiceAddress textbox has changed.
        /// </summary>
        private void pacsServiceAddressTextBox_TextChanged (object sender, EventArgs e)
        {
            // Force a PACS Service connectivity test if PacsServiceAddress changes.
            IsPacsServiceConnectivityTested = false;
        }

        /// <summary>
        /// Character has been pressed in the PacsServicePort textbox.
        /// </summary>
        private void pacsServicePortTextBox_KeyPress (object sender, KeyPressEventArgs e)
        {
            // Only allow digits
            if (!Char.IsDigit (e.KeyChar) && e.KeyChar != 8 /* BackSpace */)
                e.Handled = true;
        }

        /// <summary>
        /// PacsServicePort textbox has changed.
        /// </summary>
        private void pacsServicePortTextBox_TextChanged (object sender, EventArgs e)
        {
            // Force a PACS Service connectivity test, if either PacsServiceAddress or PacsServicePort changes.
            IsPacsServiceConnectivityTested = false;
        }

        /// <summary>
        /// Attempt connection to PACS Service.
        /// </summary>
        private void pacsServiceTestButton_Click (object sender, EventArgs e)
        {
            // In the designer the click must not reach the network or the framework.
            if (DesignMode)
                // Dont run network code in Design mode!
                return;

            // Without a framework nothing is tested and the tested flag keeps its current value.
            if (ApplicationFramework == null)
                return;

            // Cache mouse pointer
            var mouseCursor = Cursor;

            // The finally restores the saved cursor even when CheckServerConnection throws. In
            // that case the flag assignment is skipped, so the flag stays false, and the exception
            // leaves this handler.
            try
            {
                // Arrow + Hourglass mouse cursor
                Cursor = Cursors.WaitCursor;

                // Test connectivity to PACS Service
                ApplicationFramework.KeyManager.CheckServerConnection (pacsServiceAddressTextBox.Text, pacsServicePortTextBox.Text);
                // Mark that ServerAddress/ServerPort has been tested.
                IsPacsServiceConnectivityTested = true;
            }
            finally
            {
                // Restore mouse pointer
                Cursor = mouseCursor;
            }
        }

        protected override void Dispose (bool disposing)
        {
            // Disposes the designer container only when one exists; base.Dispose then releases the
            // control and its child controls.
            if (disposing && components != null)
                components.Dispose ();

            base.Dispose (disposing);
        }

        private void InitializeComponent ()
        {
            // Supplies localized resource values by key, here the blurb label's long text.
            var resources = new ComponentResourceManager (typeof (PacsServiceWizardPageControl));
            pacsServiceTableLayoutPanel = new TableLayoutPanel ();
            pacsServiceBlurbLabel = new Label ();
            pacsServiceAddressLabel = new Label ();
            pacsServicePortLabel = new Label ();
            pacsServiceAddressTextBox = new TextBox ();
            pacsServicePortTextBox = new TextBox ();
            pacsServiceTestButton = new Button ();
            // Layout is suspended on the panel and the control while their properties are set, so
            // no layout pass runs on a half-built form.
            pacsServiceTableLayoutPanel.SuspendLayout ();
            SuspendLayout ();
            //
            // pacsServiceTableLayoutPanel
            //
            pacsServiceTableLayoutPanel.ColumnCount = 3;
            // Column 0 is a fixed 140 pixels for the labels, column 1 sizes to its content and
            // column 2 takes all remaining width.
            pacsServiceTableLayoutPanel.ColumnStyles.Add (new ColumnStyle (SizeType.Absolute, 140F));
            pacsServiceTableLayoutPanel.ColumnStyles.Add (new ColumnStyle ());
            pacsServiceTableLayoutPanel.ColumnStyles.Add (new ColumnStyle (SizeType.Percent, 100F));
            // Cells are (column, row): the blurb is in row 0, the address and port pairs in rows 1
            // and 2, and the test button in row 3.
            pacsServiceTableLayoutPanel.Controls.Add (pacsServiceBlurbLabel, 0, 0);
            pacsServiceTableLayoutPanel.Controls.Add (pacsServiceAddressLabel, 0, 1);
            pacsServiceTableLayoutPanel.Controls.Add (pacsServicePortLabel, 0, 2);
            pacsServiceTableLayoutPanel.Controls.Add (pacsServiceAddressTextBox, 1, 1);
            pacsServiceTableLayoutPanel.Controls.Add (pacsServicePortTextBox, 1, 2);
            pacsServiceTableLayoutPanel.Controls.Add (pacsServiceTestButton, 0, 3);
            pacsServiceTableLayoutPanel.Dock = DockStyle.Fill;
            pacsServiceTableLayoutPanel.Location = new Point (0, 0);
            pacsServiceTableLayoutPanel.Name = "pacsServiceTableLayoutPanel";
            // Rows 0 to 3 size to their content, while row 4 is an empty 100% row that takes the
            // spare height and keeps the other rows packed at the top.
            pacsServiceTableLayoutPanel.RowCount = 5;
            pacsServiceTableLayoutPanel.RowStyles.Add (new RowStyle ());
            pacsServiceTableLayoutPanel.RowStyles.Add (new RowStyle ());
            pacsServiceTableLayoutPanel.RowStyles.Add (new RowStyle ());
            pacsServiceTableLayoutPanel.RowStyles.Add (new RowStyle ());
            pacsServiceTableLayoutPanel.RowStyles.Add (new RowStyle (SizeType.Percent, 100F));
            pacsServiceTableLayoutPanel.Size = new Size (400, 320);
            pacsServiceTableLayoutPanel.TabIndex = 0;
            //
            // pacsServiceBlurbLabel
            //
            pacsServiceBlurbLabel.AutoSize = true;
            // Spanning all three columns lets the blurb use the full width instead of the
            // 140-pixel first column.
            pacsServiceTableLayoutPanel.SetColumnSpan (pacsServiceBlurbLabel, 3);
            pacsServiceBlurbLabel.Dock = DockStyle.Fill;
            pacsServiceBlurbLabel.Location = new Point (3, 3);
            pacsServiceBlurbLabel.Margin = new Padding (3);
            pacsServiceBlurbLabel.Name = "pacsServiceBlurbLabel";
            pacsServiceBlurbLabel.Size = new Size (394, 52);
            pacsServiceBlurbLabel.TabIndex = 0;
            pacsServiceBlurbLabel.Text = resources.GetString ("pacsServiceBlurbLabel.Text");
            //
            // pacsServiceAddressLabel
            //
            pacsServiceAddressLabel.AutoSize = true;
            pacsServiceAddressLabel.Dock = DockStyle.Fill;
            pacsServiceAddressLabel.Location = new Point (3, 58);
            pacsServiceAddressLabel.Name = "pacsServiceAddressLabel";
            pacsServiceAddressLabel.Size = new Size (134, 26);
            pacsServiceAddressLabel.TabIndex = 1;
            pacsServiceAddressLabel.Text = "PACS Service address";
            pacsServiceAddressLabel.TextAlign = ContentAlignment.MiddleLeft;
            //
            // pacsServicePortLabel
            //
            pacsServicePortLabel.AutoSize = true;
            pacsServicePortLabel.Dock = DockStyle.Fill;
            pacsServicePortLabel.Location = new Point (3, 84);
            pacsServicePortLabel.Name = "pacsServicePortLabel";
            pacsServicePortLabel.Size = new Size (134, 26);
            pacsServicePortLabel.TabIndex = 2;
            pacsServicePortLabel.Text = "PACS Service port";
            pacsServicePortLabel.TextAlign = ContentAlignment.MiddleLeft;
            //
            // pacsServiceAddressTextBox
            //
            pacsServiceTableLayoutPanel.SetColumnSpan (pacsServiceAddressTextBox, 2);
            // The address box spans columns 1 and 2 and fills them, so it stretches with the page;
            // the port box sits only in column 1.
            pacsServiceAddressTextBox.Dock = DockStyle.Fill;
            pacsServiceAddressTextBox.Location = new Point (143, 61);
            pacsServiceAddressTextBox.Name = "pacsServiceAddressTextBox";
            pacsServiceAddressTextBox.Size = new Size (254, 20);
            pacsServiceAddressTextBox.TabIndex = 3;
            pacsServiceAddressTextBox.TextChanged += new EventHandler (pacsServiceAddressTextBox_TextChanged);
            //
            // pacsServicePortTextBox
            //
            pacsServicePortTextBox.Dock = DockStyle.Fill;
            pacsServicePortTextBox.Location = new Point (143, 87);
            // Together with the digit-only KeyPress filter, this limits typed input to at most
            // five digits. "99999" still exceeds the ushort range, so the port getter returns
            // 10100 for it.
            pacsServicePortTextBox.MaxLength = 5;
            pacsServicePortTextBox.Name = "pacsServicePortTextBox";
            pacsServicePortTextBox.Size = new Size (50, 20);
            pacsServicePortTextBox.TabIndex = 4;
            pacsServicePortTextBox.TextChanged += new EventHandler (pacsServicePortTextBox_TextChanged);
            // KeyPress runs before the character is inserted, so marking it handled drops any
            // character that is not a digit or backspace (code 8).
            pacsServicePortTextBox.KeyPress += new KeyPressEventHandler (pacsServicePortTextBox_KeyPress);
            //
            // pacsServiceTestButton
            //
            pacsServiceTableLayoutPanel.SetColumnSpan (pacsServiceTestButton, 3);
            pacsServiceTestButton.Dock = DockStyle.Fill;
            pacsServiceTestButton.Location = new Point (3, 113);
            pacsServiceTestButton.Name = "pacsServiceTestButton";
            pacsServiceTestButton.Size = new Size (394, 23);
            pacsServiceTestButton.TabIndex = 5;
            pacsServiceTestButton.Text = "Test PACS Service connectivity...";
            pacsServiceTestButton.UseVisualStyleBackColor = true;
            pacsServiceTestButton.Click += new EventHandler (pacsServiceTestButton_Click);
            //
            // PacsServiceWizardPageControl
            //
            AutoScaleDimensions = new SizeF (6F, 13F);
            // Font scaling uses the 6x13 base dimensions set above, so the layout grows or shrinks
            // when the runtime font differs.
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add (pacsServiceTableLayoutPanel);
            Name = "PacsServiceWizardPageControl";
            Size = new Size (400, 320);
            // ResumeLayout(false) re-enables layout without an immediate pass; PerformLayout on
            // the panel then arranges the cells once.
            pacsServiceTableLayoutPanel.ResumeLayout (false);
            pacsServiceTableLayoutPanel.PerformLayout ();
            ResumeLayout (false);
        }
    }
}
