namespace Evsator.Applications.Verification
{
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Windows.Forms;

	using log4net;

	/// <summary>
	/// Panel showing a step image that can flash or show fireworks.
	/// </summary>
	public class StepPanel : UserControl
	{
		#region Fields
		private static ILog Logger
		{
			get { return LogManager.GetLogger(typeof(StepPanel)); }
		}

		private Image _enabledImage;
		private Image _disabledImage;
		private Image _goodFireworksImage;
		private Image _badFireworksImage;
		private bool _flashOn;
		private bool _flashing;
		private bool _fireworksFlashing;
		private bool _goodFireworks;
		private int _millisecondsOn;
		private int _millisecondsOff;
		private long _duration;
		private long _startTicks;
		private Point _originalLocation;
		private Size _originalSize;
		private IContainer components;
		private PictureBox stepPictureBox;
		private Timer timer;
		#endregion

		#region Event Handlers
		/// <summary>
		/// Event handler for after flashing has ended.
		/// </summary>
		public event EventHandler FlashingEnded;
		#endregion

		/// <summary>
		/// Initializes a new instance of the <see cref="StepPanel"/> class.
		/// </summary>
		public StepPanel()
		{
			this.InitializeComponent();

			this.stepPictureBox.Image = this._initiallyEnabled ? this._enabledImage : this._disabledImage;
		}

		#region Properties
		/// <summary>
		/// Gets or sets the enabled image.
		/// </summary>
		/// <value>The enabled image.</value>
		[EditorBrowsable]
		public Image EnabledImage
		{
			get { return this._enabledImage; }
			set
			{
				this._enabledImage = value;
				this.ResetImages();
			}
		}

		/// <summary>
		/// Gets or sets a good fireworks image.
		/// </summary>
		/// <value>A good firework image.</value>
		[EditorBrowsable]
		public Image GoodFireworksImage
		{
			get { return this._goodFireworksImage; }
			set { this._goodFireworksImage = value; }
		}

		/// <summary>
		/// Gets or sets a bad fireworks image.
		/// </summary>
		/// <value>A bad firework image.</value>
		[EditorBrowsable]
		public Image BadFireworksImage
		{
			get { return this._badFireworksImage; }
			set { this._badFireworksImage = value; }
		}

		/// <summary>
		/// Gets or sets the disabled image.
		/// </summary>
		/// <value>The disabled image.</value>
		[EditorBrowsable]
		public Image DisabledImage
		{
			get { return this._disabledImage; }
			set
			{
				this._disabledImage = value;
				this.ResetImages();
			}
		}

		private bool _initiallyEnabled = true;
		
		/// <summary>
		/// Gets or sets a value indicating whether the control is initially enabled.
		/// </summary>
		/// <value><c>true</c> if initially enabled; otherwise, <c>false</c>.</value>
		[EditorBrowsable]
		public bool InitiallyEnabled
		{
			get { return this._initiallyEnabled; }
			set
			{
				this._initiallyEnabled = value;
				this.ResetImages();
			}
		}
		#endregion

		#region Methods
		/// <summary>
		/// Method to start flashing this control.
		/// </summary>
		public void Flash(bool disableAfter)
		{
			this.Flash(250, 250, 1000, disableAfter);
		}

		public void Flash()
		{
			this.Flash(250, 250, 1000, true);
		}

		/// <summary>
		/// Method to start flashing this control.
		/// </summary>
		/// <param name="milisecondsOn">The miliseconds to show.</param>
		/// <param name="milisecondsOff">The miliseconds to hide.</param>
		/// <param name="duration">The duration of flashing.</param>
		/// <param name="disable">Should disable flashing if timer reaches the duration.</param>
		public void Flash(int milisecondsOn, int milisecondsOff, long duration, bool disable)
		{
			if (StepPanel.Logger.IsDebugEnabled)
			{
				StepPanel.Logger.Debug("Flashing:");
				StepPanel.Logger.Debug(" - Flash is OFF for " + milisecondsOff + "ms.");
				StepPanel.Logger.Debug(" - Flash is ON for " + milisecondsOn + "ms.");
				StepPanel.Logger.Debug(" - Flash frequency is " + (1000.0 / (milisecondsOff + milisecondsOn)) + "Hz.");
			}

			if (!this._flashing)
			{
				this._originalLocation = this.Location;
				this._originalSize = this.Size;

				this._millisecondsOn = milisecondsOn;
				this._millisecondsOff = milisecondsOff;

				this._disableAfter = disable;

				this._duration = duration;
				this._startTicks = DateTime.Now.Ticks;

				this._flashing = true;
				this._flashOn = true;
				this.timer.Enabled = true;
			}
		}

		/// <summary>
		/// Method to stop flashing of the fireworks.
		/// </summary>
		public void StopFireworks()
		{
			this.StopFlashing();
		}

		/// <summary>
		/// Method to stop flashing.
		/// </summary>
		public void StopFlashing()
		{
			if (this._flashing)
			{
				this.timer.Enabled = false;

				this.Location = this._originalLocation;
				this.Size = this._originalSize;

				this._flashing = false;

				if (this._fireworksFlashing)
				{
					this._fireworksFlashing = false;
					this.stepPictureBox.Image = this._goodFireworks ? this.GoodFireworksImage : this.BadFireworksImage;
				}

				if (this._disableAfter)
				{
					this.Enabled = false;
				}

				if (this.FlashingEnded != null)
				{
					this.FlashingEnded(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Method to show some fireworks.
		/// </summary>
		public void ShowFireworks()
		{
			this.ShowFireworks(true, true);
		}

		/// <summary>
		/// Method to show some fireworks.
		/// </summary>
		/// <param name="goodFireworks">Whether or not the fireworks are to be good or bad.</param>
		/// <param name="disableAfter">Should the control be disabled once flashing has stopped.</param>
		public void ShowFireworks(bool goodFireworks, bool disableAfter)
		{
			this.ShowFireworks(goodFireworks, 100, 100, 5000, disableAfter);
		}

		/// <summary>
		/// Method to show some fireworks.
		/// </summary>
		/// <param name="goodFireworks">Show good fireworks if true, bad otherwise.</param>
		/// <param name="milisecondsOn">The miliseconds to show.</param>
		/// <param name="milisecondsOff">The miliseconds to hide.</param>
		/// <param name="duration">The duration of flashing.</param>
		/// <param name="disable">Should disable flashing if timer reaches the duration.</param>
		public void ShowFireworks(bool goodFireworks, int milisecondsOn, int milisecondsOff, long duration, bool disable)
		{
			if (!this._flashing)
			{
				if (goodFireworks)
				{
					if (this.GoodFireworksImage == null)
					{
						return;
					}
				}
				else
				{
					if (this.BadFireworksImage == null)
					{
						return;
					}
				}

				this._originalLocation = this.Location;
				this._originalSize = this.Size;

				this._millisecondsOn = milisecondsOn;
				this._millisecondsOff = milisecondsOff;

				this._disableAfter = disable;

				this._duration = duration;
				this._startTicks = DateTime.Now.Ticks;

				this.Enabled = true;

				this._goodFireworks = goodFireworks;
				this.stepPictureBox.Image = goodFireworks ? this.GoodFireworksImage : this.BadFireworksImage;
				this._fireworksFlashing = true;

				this._flashing = true;
				this._flashOn = true;
				this.timer.Enabled = true;
			}
		}
		#endregion

		private bool _disableAfter = true;

		private void ResetImages()
		{
			this.stepPictureBox.Image = this._initiallyEnabled ? this._enabledImage : this._disabledImage;
		}

		private void StepPanel_EnabledChanged(object sender, EventArgs e)
		{
			this.stepPictureBox.Image = this.Enabled ? this._enabledImage : this._disabledImage;
		}

		private void timer_Tick(object sender, EventArgs e)
		{
			if (this._flashing)
			{
				if (((DateTime.Now.Ticks - this._startTicks) / TimeSpan.TicksPerMillisecond) >= this._duration)
				{
					this.StopFlashing();
				}
				else
				{
					if (this._flashOn)
					{
						this.Location = new Point(this.Location.X - 2, this.Location.Y - 2);
						this.Height += 4;
						this.Width += 4;

						this.timer.Interval = this._millisecondsOff;
					}
					else
					{
						this.Location = new Point(this.Location.X + 2, this.Location.Y + 2);
						this.Height -= 4;
						this.Width -= 4;

						this.timer.Interval = this._millisecondsOn;
					}

					this._flashOn = !this._flashOn;
				}
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">A boolean indicating if resources should be clean.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (this.components != null))
			{
				this.components.Dispose();
			}

			base.Dispose(disposing);
		}

		/// <summary>
		/// Method to initialize the components.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new Container();
			this.stepPictureBox = new PictureBox();
			this.timer = new Timer(this.components);
			((ISupportInitialize)(this.stepPictureBox)).BeginInit();
			this.SuspendLayout();
			// 
			// stepPictureBox
			// 
			this.stepPictureBox.Dock = DockStyle.Fill;
			this.stepPictureBox.Location = new Point(0, 0);
			this.stepPictureBox.Name = "stepPictureBox";
			this.stepPictureBox.Size = new Size(196, 201);
			this.stepPictureBox.SizeMode = PictureBoxSizeMode.StretchImage;
			this.stepPictureBox.TabIndex = 2;
			this.stepPictureBox.TabStop = false;
			// 
			// timer
			// 
			this.timer.Tick += new EventHandler(this.timer_Tick);
			// 
			// StepPanel
			// 
			this.AutoScaleDimensions = new SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.BackColor = Color.Transparent;
			this.Controls.Add(this.stepPictureBox);
			this.Font = new Font("Microsoft Sans Serif", 7.8F);
			this.ForeColor = SystemColors.ControlText;
			this.Name = "StepPanel";
			this.Size = new Size(196, 201);
			this.EnabledChanged += new EventHandler(this.StepPanel_EnabledChanged);
			((ISupportInitialize)(this.stepPictureBox)).EndInit();
			this.ResumeLayout(false);

		}
	}
}
