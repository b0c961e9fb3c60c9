/*
 * Draws a round sky plot: an outer horizon ring, an inner ring, eight compass spokes with letters,
 * a bearing arrow, and one icon per satellite, placed by azimuth and elevation and coloured by
 * signal-to-noise rating. Once a Receiver is attached, its azimuth and elevation events recompute
 * that satellite's cached screen offset in SatelliteX/SatelliteY, keyed by Satellite.Index,
 * through CalculateSatellite. Its other events only request a repaint. Orientation, Bearing and
 * centre changes recompute every cached offset, because the plot's rotation and scale are built
 * into those numbers. OnPaint draws everything into OffScreenBitmap and then copies the bitmap to
 * the screen, and SatelliteViewer_Resize keeps the sizes, centre, clip region and bitmap in step
 * with the control's size.
 */
using System;
using System.Globalization;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;

namespace FenbeRex.Gps.Controls
{
	[Designer(typeof(SatelliteViewerDesigner))]
	[ToolboxBitmap(typeof(SatelliteViewer))]
	public class SatelliteViewer : Control
	{
		/// <summary>
		/// Multiplying a value in degrees by this gives radians, for example 90 * PiRadians ≈
		/// 1.5708, which is the form Math.Sin and Math.Cos expect.
		/// </summary>
		private const Double PiRadians = 0.017453292519943295;
		private Receiver oReceiver;
		private double[] SatelliteAzimuth = new double[33];
		private double[] SatelliteElevation = new double[33];
		/// <summary>
		/// Each satellite's offset in pixels from the plot centre, written by CalculateSatellite
		/// and read by OnPaint. The slot is Satellite.Index, so an index outside 0..32 throws when
		/// the offset is stored or read.
		/// </summary>
		private double[] SatelliteX = new double[33];
		private double[] SatelliteY = new double[33];
		/// <summary>
		/// Quarter and half sizes place the inner ring. For a width of 200 these are 50 and 99, so
		/// that ring spans x 50..149.
		/// </summary>
		private int QuarterWidth;
		private int QuarterHeight;
		private int HalfWidth;
		private int HalfHeight;
		private Bitmap OffScreenBitmap;
		/// <summary>
		/// Plot centre in pixels, stored with float precision. A width of 201 gives 100.5. Setting
		/// it through CenterX or CenterY rescales every cached satellite offset.
		/// </summary>
		private double pCenterX;
		private double pCenterY;
		private Pen oFixLinePen;
		private System.Drawing.Color oFixLineColor = System.Drawing.Color.FromArgb(200, 0, 255, 0);
		private SolidBrush oCompassBrush;
		private System.Drawing.Color oCompassColor = System.Drawing.Color.FromArgb(200, 0, 0, 0);
		private SolidBrush oPrcBrush;
		private System.Drawing.Color oPseudoRandomCodeColor = System.Drawing.Color.FromArgb(200, 0, 0, 0);
		private Pen oBearingArrowPen;
		private System.Drawing.Color oBearingArrowColor = System.Drawing.Color.FromArgb(64, 0, 0, 64);
		private Pen oBearingLinePen;
		private System.Drawing.Color oBearingLineColor = System.Drawing.Color.FromArgb(200, 128, 0, 0);
		private Pen oCompassOutlinePen;
		private System.Drawing.Color oCompassOutlineColor = System.Drawing.Color.FromArgb(128, 0, 0, 0);
		private Pen oNoSignalOutlinePen;
		private System.Drawing.Color oNoSignalFillColor = System.Drawing.Color.FromArgb(200, 128, 128, 128);
		private SolidBrush oNoSignalBrush;
		private System.Drawing.Color oNoSignalOutlineColor = System.Drawing.Color.FromArgb(200, 0, 0, 0);
		private Pen oPoorSignalOutlinePen;
		private System.Drawing.Color oPoorSignalFillColor = System.Drawing.Color.FromArgb(200, 255, 0, 0);
		private SolidBrush oPoorSignalBrush;
		private System.Drawing.Color oPoorSignalOutlineColor = System.Drawing.Color.FromArgb(200, 0, 0, 0);
		private Pen oModerateSignalOutlinePen;
		private System.Drawing.Color oModerateSignalFillColor = System.Drawing.Color.FromArgb(200, 255, 255, 0);
		private SolidBrush oModerateSignalBrush;
		private System.Drawing.Color oModerateSignalOutlineColor = System.Drawing.Color.FromArgb(200, 0, 0, 0);
		private Pen oGoodSignalOutlinePen;
		private System.Drawing.Color oGoodSignalFillColor = System.Drawing.Color.FromArgb(200, 0, 255, 0);
		private SolidBrush oGoodSignalBrush;
		private System.Drawing.Color oGoodSignalOutlineColor = System.Drawing.Color.FromArgb(200, 0, 0, 0);
		private double oBearing;
		private double oDestinationBearing;
		private System.Drawing.Font oCompassFont;
		private System.Drawing.Font oPseudoRandomCodeFont;
		private bool bIsCompassVisible = true;
		private bool bIsSatellitePrcVisible = true;
		private RegionShapeMode lRegionShape = RegionShapeMode.Circular;
		private OrientationMode lOrientation = OrientationMode.BearingUp;
		private int lRegionBorder = 5; //Region will be 5 pixels larger on every side, keeps the n-s-e-w pseudo-random code numbers from getting clipped

		/// <summary>
		/// Builds the pens and brushes from the default colour fields and copies the control's
		/// current Font into both text fonts. It then runs the resize logic once, so the region and
		/// bitmap exist before the first paint.
		/// </summary>
		public SatelliteViewer()
		{
			try
			{
				InitializeComponent();

				oCompassFont = this.Font;
				oPseudoRandomCodeFont = this.Font;
				QuarterWidth = System.Convert.ToInt32(this.Width / 4);
				QuarterHeight = System.Convert.ToInt32(this.Height / 4);
				HalfWidth = System.Convert.ToInt32(this.Width / 2 - 1);
				HalfHeight = System.Convert.ToInt32(this.Height / 2 - 1);
				pCenterX = System.Convert.ToSingle((double)this.Width / 2);
				pCenterY = System.Convert.ToSingle((double)this.Height / 2);

				oFixLinePen = new Pen(oFixLineColor, 5);
				oBearingArrowPen = new Pen(oBearingArrowColor, 3);
				oCompassBrush = new SolidBrush(oCompassColor);
				oPrcBrush = new SolidBrush(oPseudoRandomCodeColor);
				oBearingLinePen = new Pen(oBearingLineColor);
				oCompassOutlinePen = new Pen(oCompassOutlineColor);
				oNoSignalOutlinePen = new Pen(oNoSignalOutlineColor);
				oNoSignalBrush = new SolidBrush(oNoSignalFillColor);
				oPoorSignalOutlinePen = new Pen(oPoorSignalOutlineColor);
				oPoorSignalBrush = new SolidBrush(oPoorSignalFillColor);
				oModerateSignalOutlinePen = new Pen(oModerateSignalOutlineColor);
				oModerateSignalBrush = new SolidBrush(oModerateSignalFillColor);
				oGoodSignalOutlinePen = new Pen(oGoodSignalOutlineColor);
				oGoodSignalBrush = new SolidBrush(oGoodSignalFillColor);

				// These inherited appearance changes only need a repaint. Nothing cached depends
				// on them.
				base.FontChanged += SatelliteViewer_NeedRedraw;
				base.BackColorChanged += SatelliteViewer_NeedRedraw;
				base.BackgroundImageChanged += SatelliteViewer_NeedRedraw;
				// The handler ignores its arguments, so nulls are accepted. InitializeComponent
				// has already subscribed it to Resize for later size changes.
				SatelliteViewer_Resize(null, null);
				// UserPaint and AllPaintingInWmPaint leave all drawing to OnPaint. ResizeRedraw
				// repaints the whole control after every size change.
				SetStyle(ControlStyles.DoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
			}
			catch
			{
				throw;
			}
		}

		#region " ===== INITIALIZE COMPONENT ===== "
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Resize += SatelliteViewer_Resize;

		}
		#endregion

		#region " === PUBLIC INTERFACE === "

		#region " === PROPERTIES === "

		[Category("Appearance"), DefaultValue(typeof(Font), "Microsoft Sans Serif, 8.25pt"), Description("Returns/sets the font used to display compass directions.")]
		public Font CompassFont
		{
			get { return oCompassFont; }
			set
			{
				// An unchanged font causes no repaint. A null current font always accepts the new
				// value, and a null value is allowed because OnPaint substitutes a default font.
				if (oCompassFont != null && oCompassFont.Equals(value))
				{
					return;
				}
				this.oCompassFont = value;

				Invalidate();
			}
		}
		/// <summary>
		/// The setter returns early for an unchanged value, so satellites are rescaled only on a
		/// real change. Any exception raised while recalculating is caught and dropped, and the new
		/// centre is kept.
		/// </summary>
		internal double CenterX
		{
			get { return pCenterX; }
			set
			{
				if (pCenterX == value)
				{
					return;
				}
				try
				{
					this.pCenterX = value;
					// With no receiver attached there are no satellites to rescale, so only the
					// value is stored.
					if (this.oReceiver == null)
					{
						return;
					}
					foreach (Satellite oSatellite in this.oReceiver.Satellites)
					{
						CalculateSatellite(oSatellite);
					}
				}
				catch (Exception oError)
				{

				}
			}
		}
		internal double CenterY
		{
			get { return pCenterY; }
			set
			{
				if (pCenterY == value)
				{
					return;
				}
				try
				{
					this.pCenterY = value;
					if (this.oReceiver == null)
					{
						return;
					}
					foreach (Satellite oSatellite in this.oReceiver.Satellites)
					{
						CalculateSatellite(oSatellite);
					}
				}
				catch (Exception oError)
				{

				}
			}
		}

		/// <summary>
		/// Hidden from the designer. The compass and Prc fonts take this font only in the
		/// constructor, so a later change here just triggers a repaint through FontChanged.
		/// </summary>
		[Browsable(false)]
		public override Font Font
		{
			get { return base.Font; }
			set { base.Font = value; }
		}

		/// <summary>
		/// Switching orientation changes the rotation CalculateSatellite applies, so every cached
		/// offset is rebuilt before the repaint.
		/// </summary>
		[Category("Behavior"), DefaultValue(OrientationMode.BearingUp), Description("Returns/sets whether the control has North pointing straight up, or if the control is rotated so that the current bearing is straight up.")]
		public OrientationMode Orientation
		{
			get { return this.lOrientation; }
			set
			{
				if (this.lOrientation == value)
				{
					return;
				}
				this.lOrientation = value;
				if (this.Receiver != null)
				{
					foreach (Satellite oSatellite in Receiver.Satellites)
					{
						CalculateSatellite(oSatellite);
					}
				}
				Invalidate();
			}
		}

		/// <summary>
		/// Hides the inherited Text from the designer. Through this type it always reads null and
		/// discards writes, but code holding a Control reference still reaches the base property.
		/// </summary>
		[Browsable(false)]
		public string Text
		{
			get { return null; }
			set
			{
			}
		}

		[Browsable(false)]
		public System.Windows.Forms.RightToLeft RightToLeft
		{
			get { return System.Windows.Forms.RightToLeft.No; }
			set
			{
			}
		}

		/// <summary>
		/// The padding matters only for the circular region. UpdateRegionShape grows the ellipse by
		/// this many pixels on each side.
		/// </summary>
		[Category("Appearance"), DefaultValue(5), Description("Allows a circular region to be padded to prevent clipping of compass and Pseudo-Random Code numbers.")]
		public int RegionBorder
		{
			get { return this.lRegionBorder; }
			set
			{
				if (this.lRegionBorder == value)
				{
					return;
				}
				this.lRegionBorder = value;
				UpdateRegionShape();
			}
		}

		/// <summary>
		/// Rebuilding the region changes which pixels of the control are shown at all. The corners
		/// outside the ellipse are cut away in Circular mode.
		/// </summary>
		[Category("Appearance"), DefaultValue(typeof(RegionShapeMode), "Circular"), Description("Controls whether the control is drawn as an opaque square or circle shape.  Circular is used when the control is in front of an image or other controls.")]
		public RegionShapeMode RegionShape
		{
			get { return this.lRegionShape; }
			set
			{
				if (this.lRegionShape == value)
				{
					return;
				}
				this.lRegionShape = value;
				UpdateRegionShape();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(Font), "Microsoft Sans Serif, 8.25pt"), Description("Returns/sets the font used to display the numeric Pseudo-Random Code (Prc) of each satellite.")]
		public Font PseudoRandomCodeFont
		{
			get { return oPseudoRandomCodeFont; }
			set
			{
				if (oPseudoRandomCodeFont != null && oPseudoRandomCodeFont.Equals(value))
				{
					return;
				}
				this.oPseudoRandomCodeFont = value;

				Invalidate();
			}
		}

		/// <summary>
		/// In BearingUp mode the plot rotates by the bearing, so every cached satellite offset is
		/// recomputed. The recomputation also runs in NorthUp mode, where the results are the same
		/// as before.
		/// </summary>
		[Category("Appearance"), DefaultValue(typeof(double), "0"), Description("Returns/sets the current direction of travel.  This can also be used to manually rotate the control.")]
		public double Bearing
		{
			get { return oBearing; }
			set
			{
				if (oBearing == value)
				{
					return;
				}
				this.oBearing = value;
				if (oReceiver != null)
				{
					foreach (Satellite oSatellite in oReceiver.Satellites)
					{
						CalculateSatellite(oSatellite);
					}
				}

				Invalidate();
			}
		}

		/// <summary>
		/// Only the arrow drawn in BearingUp mode uses this value, and no cached offset depends on
		/// it, so a repaint is enough.
		/// </summary>
		[Category("Appearance"), DefaultValue(typeof(double), "0"), Description("Returns/sets the bearing to the next destination point (if any) when the RotationMode property is set to RotateControlToBearing.")]
		public double DestinationBearing
		{
			get { return oDestinationBearing; }
			set
			{
				if (oDestinationBearing == value)
				{
					return;
				}
				this.oDestinationBearing = value;
				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(true), Description("Returns/sets if compass indicators are displayed.")]
		public bool IsCompassVisible
		{
			get { return bIsCompassVisible; }
			set
			{
				if (bIsCompassVisible == value)
				{
					return;
				}
				this.bIsCompassVisible = value;
				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(true), Description("Returns/sets if satellite Prc numbers are displayed below each satellite icon.")]
		public bool IsSatellitePrcVisible
		{
			get { return bIsSatellitePrcVisible; }
			set
			{
				if (bIsSatellitePrcVisible == value)
				{
					return;
				}
				this.bIsSatellitePrcVisible = value;
				Invalidate();
			}
		}

		/// <summary>
		/// Each colour setter below follows the same pattern: skip an equal value, store it,
		/// rebuild the matching pen or brush that OnPaint draws with, and repaint.
		/// </summary>
		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 128, 128, 128"), Description("The fill color of a satellite which has no signal.")]
		public System.Drawing.Color NoSignalFillColor
		{
			get { return oNoSignalFillColor; }
			set
			{
				if (oNoSignalFillColor.Equals(value))
				{
					return;
				}
				oNoSignalFillColor = value;
				// OnPaint uses this brush for satellites whose rating is None.
				oNoSignalBrush = new SolidBrush(NoSignalFillColor);

				Invalidate();
			}
		}

		/// <summary>
		/// Hidden from the designer. The value is also written into the colour fields that the
		/// CompassColor and PseudoRandomCodeColor getters return.
		/// </summary>
		[Browsable(false)]
		public override System.Drawing.Color ForeColor
		{
			get { return base.ForeColor; }
			set
			{
				base.ForeColor = value;
				this.oCompassColor = value;
				this.oPseudoRandomCodeColor = value;
				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 0, 0"), Description("The color around a satellite which has no signal.")]
		public System.Drawing.Color NoSignalOutlineColor
		{
			get { return oNoSignalOutlineColor; }
			set
			{
				if (oNoSignalOutlineColor.Equals(value))
				{
					return;
				}
				oNoSignalOutlineColor = value;
				oNoSignalOutlinePen = new Pen(NoSignalOutlineColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "64, 0, 0, 64"), Description("The color used when drawing the arrow which indicates the current direction of travel.")]
		public System.Drawing.Color BearingArrowColor
		{
			get { return oBearingArrowColor; }
			set
			{
				if (oBearingArrowColor.Equals(value))
				{
					return;
				}
				this.oBearingArrowColor = value;
				// The pen width of 3 used in the constructor is kept, so the arrow keeps its
				// thickness after a colour change.
				oBearingArrowPen = new Pen(oBearingArrowColor, 3);

				Invalidate();
			}
		}

		/// <summary>
		/// OnPaint draws this line only in BearingUp mode, from the centre straight up to the top
		/// edge.
		/// </summary>
		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 128, 0, 0"), Description("The color used to draw a line straight up from the center of the control when the RotationMode is set to RotateControlToBearing.  This line is otherwise invisible.")]
		public System.Drawing.Color BearingLineColor
		{
			get { return oBearingLineColor; }
			set
			{
				if (oBearingLineColor.Equals(value))
				{
					return;
				}
				this.oBearingLineColor = value;
				oBearingLinePen = new Pen(oBearingLineColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "128, 0, 0, 0"), Description("The color used to draw the horizon and directional spokes.")]
		public System.Drawing.Color CompassOutlineColor
		{
			get { return oCompassOutlineColor; }
			set
			{
				if (oCompassOutlineColor.Equals(value))
				{
					return;
				}
				this.oCompassOutlineColor = value;
				this.oCompassOutlinePen = new Pen(oCompassOutlineColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 0, 0"), Description("The color used to draw compass direction text.")]
		public System.Drawing.Color CompassColor
		{
			get { return oCompassColor; }
			set
			{
				if (oCompassColor.Equals(value))
				{
					return;
				}
				this.oCompassColor = value;
				this.oCompassBrush = new SolidBrush(this.CompassColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 0, 0"), Description("The color used to draw Pseudo-Random Code (Prc) numbers below each satellite icon.")]
		public System.Drawing.Color PseudoRandomCodeColor
		{
			get { return oPseudoRandomCodeColor; }
			set
			{
				if (oPseudoRandomCodeColor.Equals(value))
				{
					return;
				}
				this.oPseudoRandomCodeColor = value;
				this.oPrcBrush = new SolidBrush(this.PseudoRandomCodeColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 255, 0, 0"), Description("The fill color of a satellite which has a weak signal.")]
		public System.Drawing.Color PoorSignalFillColor
		{
			get { return oPoorSignalFillColor; }
			set
			{
				if (oPoorSignalFillColor.Equals(value))
				{
					return;
				}
				oPoorSignalFillColor = value;
				oPoorSignalBrush = new SolidBrush(PoorSignalFillColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 0, 0"), Description("The color around a satellite which has a weak signal.")]
		public System.Drawing.Color PoorSignalOutlineColor
		{
			get { return oPoorSignalOutlineColor; }
			set
			{
				if (oPoorSignalOutlineColor.Equals(value))
				{
					return;
				}
				oPoorSignalOutlineColor = value;
				oPoorSignalOutlinePen = new Pen(PoorSignalOutlineColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 255, 255, 0"), Description("The fill color of a satellite which has a decent signal.")]
		public System.Drawing.Color ModerateSignalFillColor
		{
			get { return oModerateSignalFillColor; }
			set
			{
				if (oModerateSignalFillColor.Equals(value))
				{
					return;
				}
				oModerateSignalFillColor = value;
				oModerateSignalBrush = new SolidBrush(ModerateSignalFillColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 0, 0"), Description("The color around a satellite which has a moderate signal.")]
		public System.Drawing.Color ModerateSignalOutlineColor
		{
			get { return oModerateSignalOutlineColor; }
			set
			{
				if (oModerateSignalOutlineColor.Equals(value))
				{
					return;
				}
				oModerateSignalOutlineColor = value;
				oModerateSignalOutlinePen = new Pen(ModerateSignalOutlineColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 255, 0"), Description("The fill color of a satellite which has a strong signal.")]
		public System.Drawing.Color GoodSignalFillColor
		{
			get { return oGoodSignalFillColor; }
			set
			{
				if (oGoodSignalFillColor.Equals(value))
				{
					return;
				}
				oGoodSignalFillColor = value;
				oGoodSignalBrush = new SolidBrush(GoodSignalFillColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 0, 0"), Description("The color around a satellite which has a good signal.")]
		public System.Drawing.Color GoodSignalOutlineColor
		{
			get { return oGoodSignalOutlineColor; }
			set
			{
				if (oGoodSignalOutlineColor.Equals(value))
				{
					return;
				}
				oGoodSignalOutlineColor = value;
				oGoodSignalOutlinePen = new Pen(GoodSignalOutlineColor);

				Invalidate();
			}
		}

		[Category("Appearance"), DefaultValue(typeof(System.Drawing.Color), "200, 0, 255, 0"), Description("The color used to draw the line from a satellite to the center if the satellite is involved in a fix solution.")]
		public System.Drawing.Color FixLineColor
		{
			get { return oFixLineColor; }
			set
			{
				if (oFixLineColor.Equals(value))
				{
					return;
				}
				oFixLineColor = value;
				// The pen width of 5 is kept to match the pen the constructor creates.
				oFixLinePen = new Pen(oFixLineColor, 5);

				Invalidate();
			}
		}

		/// <summary>
		/// Setting null stores null and stops, so OnPaint then draws only the compass.
		/// </summary>
		[Browsable(false)]
		public Receiver Receiver
		{
			get { return oReceiver; }
			set
			{
				oReceiver = value;
				if (value == null)
				{
					return;
				}
				// Connect and disconnect only change what is drawn, so they share the plain redraw
				// handler.
				oReceiver.Connected += SatelliteViewer_NeedRedraw;
				oReceiver.Disconnected += SatelliteViewer_NeedRedraw;
				oReceiver.SatelliteAzimuthChanged += oReceiver_SatelliteAzimuthChanged;
				// Elevation goes to the azimuth handler because both values feed
				// CalculateSatellite. Fix, Prc and signal changes only alter colours, lines or
				// labels and go to the repaint-only handler.
				oReceiver.SatelliteElevationChanged += oReceiver_SatelliteAzimuthChanged;
				oReceiver.SatelliteFixLost += oReceiver_SatelliteChanged;
				oReceiver.SatelliteFixObtained += oReceiver_SatelliteChanged;
				oReceiver.SatellitePseudoRandomCodeChanged += oReceiver_SatelliteChanged;
				oReceiver.SatelliteSignalToNoiseRatioChanged += oReceiver_SatelliteChanged;
				oReceiver.BearingChanged += oReceiver_BearingChanged;
				// Refreshes the sizes and region once a receiver is attached. The centre setters skip
				// an unchanged size, so the new receiver's satellites are placed here.
				SatelliteViewer_Resize(null, null);
				foreach (Satellite oSatellite in oReceiver.Satellites)
				{
					CalculateSatellite(oSatellite);
				}
			}
		}
		#endregion
		#endregion

		#region " === PROTECTED METHODS / SUBROUTINES / FUNCTIONS === "

		/// <summary>
		/// Runs on every resize and once from both the constructor and the Receiver setter. The
		/// CenterX and CenterY setters recompute satellite offsets only when the centre actually
		/// moves. Any failure is rethrown wrapped with a short message.
		/// </summary>
		private void SatelliteViewer_Resize(System.Object sender, System.EventArgs e)
		{
			try
			{
				// The division is integer division, so a width of 201 gives QuarterWidth 50 and
				// HalfWidth 99.
				this.QuarterWidth = System.Convert.ToInt32(this.Width / 4);
				this.HalfWidth = System.Convert.ToInt32(this.Width / 2 - 1);
				this.QuarterHeight = System.Convert.ToInt32(this.Height / 4);
				this.HalfHeight = System.Convert.ToInt32(this.Height / 2 - 1);
				CenterX = System.Convert.ToSingle((double)this.Width / 2);
				CenterY = System.Convert.ToSingle((double)this.Height / 2);
				UpdateRegionShape();

				// A fresh bitmap is made only for a positive client area, because a Bitmap with a
				// zero dimension cannot be created. An empty control keeps its previous bitmap,
				// and OnPaint returns early in that case.
				if(this.ClientSize.Width>0 & this.ClientSize.Height>0)
				OffScreenBitmap = new Bitmap(this.ClientSize.Width, this.ClientSize.Height);
			}
			catch (Exception ex)
			{
                throw new Exception("Unable to resize: ", ex);
			}
		}

		/// <summary>
		/// Sets the control's Region from the current RegionShape and RegionBorder. Pixels outside
		/// the region are neither drawn nor clickable, so content behind the control shows through
		/// the cut-away corners.
		/// </summary>
		private void UpdateRegionShape()
		{
			System.Drawing.Drawing2D.GraphicsPath oRegionPath = new System.Drawing.Drawing2D.GraphicsPath();
			switch (RegionShape)
			{
				case RegionShapeMode.Circular:
					// With width 200 and a border of 5, the ellipse runs from -5,-5 with size
					// 210x210. It reaches slightly past the outer ring so that labels near the
					// edge are not cut off.
					oRegionPath.AddEllipse(-lRegionBorder, -lRegionBorder, Width + lRegionBorder * 2, Height + lRegionBorder * 2);
					break;
				case RegionShapeMode.Square:
					oRegionPath.AddRectangle(new Rectangle(0, 0, this.Width, this.Height));
					break;
			}
			this.Region = new System.Drawing.Region(oRegionPath);
			oRegionPath.Dispose();
		}

		/// <summary>
		/// Centres text on a point, then shifts it to keep it inside the control's bounds. For a
		/// width of 200, text 20 wide centred at x 195 starts at 185, overruns to 205, and is moved
		/// to 180.
		/// </summary>
		private void DrawCenteredText(System.Drawing.Graphics g, string text, System.Drawing.Font font, Brush Brush, double CenterX, double CenterY)
		{
			SizeF MeasuredSize = g.MeasureString(text, font);
			double x = CenterX - (MeasuredSize.Width / 2);
			if (x < 0)
			{
				x = 0;
			}
			// This test comes after the left-edge check, so text wider than the control ends up
			// with a negative x, aligned to the right edge.
			if (x + MeasuredSize.Width > this.Width)
			{
				x = this.Width - MeasuredSize.Width;
			}
			double y = CenterY - (MeasuredSize.Height / 2);
			if (y < 0)
			{
				y = 0;
			}
			if (y + MeasuredSize.Height > this.Height)
			{
				y = this.Height - MeasuredSize.Height;
			}
			g.DrawString(text, font, Brush, (float)x, (float)y);
		}

		/// <summary>
		/// Overridable hook that receives a PaintEventArgs wrapping the off-screen bitmap's
		/// Graphics. It is called after everything else is drawn and before the bitmap is copied,
		/// so anything it draws appears on top.
		/// </summary>
		public virtual void OnPaintAdornments(PaintEventArgs pe)
		{
		}

		/// <summary>
		/// Paints in a fixed order, with each layer drawn over the ones before: background, rings,
		/// spokes and letters, then the bearing line. With a receiver attached it continues with
		/// the arrow, the waiting text, the fix lines, and the satellite icons with their Prc
		/// labels. Adornments come last, and then the bitmap is copied to the screen.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			try
			{
				// Both tests are always evaluated. An empty client area paints nothing, because no
				// bitmap of that size can exist.
				if (this.ClientSize.Width < 1 | this.ClientSize.Height < 1)
				{
					return;
				}
				// Covers a first paint that happens before any resize has produced a bitmap.
				if (OffScreenBitmap == null)
				{
					OffScreenBitmap = new Bitmap(this.ClientSize.Width, this.ClientSize.Height);
				}

				Graphics g = Graphics.FromImage(OffScreenBitmap);
				double HorizonRotation = 0.0;
				double x = 0;
				double y = 0;
				double OppositeX = 0;
				double OppositeY = 0;
				double d = 0;
				// A screen point sits at (sin a * centreX, cos a * centreY) from the centre, and
				// screen y grows downward. An angle of 180 therefore points up, and a compass
				// direction θ is drawn at HorizonRotation - θ. In NorthUp mode north (θ 0) is at
				// 180, which is the top, and east is at 90, which is the right.
				switch (this.Orientation)
				{
					case OrientationMode.NorthUp:
						HorizonRotation = 180;
						break;
					case OrientationMode.BearingUp:
						// In BearingUp mode the whole rose turns by the bearing. At bearing 90,
						// north is drawn at 270, on the left, so the direction of travel points
						// up.
						HorizonRotation = System.Convert.ToSingle(180 + this.Bearing);
						break;
				}
				g.PixelOffsetMode = PixelOffsetMode.HighQuality;
				g.SmoothingMode = SmoothingMode.AntiAlias;
				g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
				if ((this.BackgroundImage == null))
				{
					g.Clear(this.BackColor);
				}
				else
				{
					g.DrawImage(this.BackgroundImage, 0, 0, this.Width, this.Height);
				}
				// The inner ring has half the outer radius. CalculateSatellite maps a 45°
				// elevation to half the radius, so the ring marks roughly that elevation.
				g.DrawEllipse(this.oCompassOutlinePen, 0, 0, this.Width - 1, this.Height - 1);
				g.DrawEllipse(this.oCompassOutlinePen, this.QuarterWidth, this.QuarterHeight, this.HalfWidth, this.HalfHeight);

				// Each spoke runs the full radius. Its two letters are drawn 5 pixels further in
				// so they sit just inside the ring.
				x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 0) * PiRadians) * this.pCenterX);
				y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 0) * PiRadians) * this.pCenterY);
				OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 180) * PiRadians) * this.pCenterX);
				OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 180) * PiRadians) * this.pCenterY);
				g.DrawLine(oCompassOutlinePen, (float)(this.pCenterX + x), (float)(this.pCenterY + y), (float)(this.pCenterX + OppositeX), (float)(this.pCenterY + OppositeY));
				if (IsCompassVisible)
				{
					x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 0) * PiRadians) * (this.pCenterX - 5));
					y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 0) * PiRadians) * (this.pCenterY - 5));
					OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 180) * PiRadians) * (this.pCenterX - 5));
					OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 180) * PiRadians) * (this.pCenterY - 5));
					// A null compass font is replaced here, and the replacement is stored, so
					// later paints reuse it.
					if (oCompassFont == null)
					{
						oCompassFont = new Font("Microsoft Sans Serif", 8.25F);
					}
					DrawCenteredText(g, "N", oCompassFont, oCompassBrush, this.pCenterX + x, this.pCenterY + y);
					DrawCenteredText(g, "S", oCompassFont, oCompassBrush, this.pCenterX + OppositeX, this.pCenterY + OppositeY);
				}

				// East-west spoke: 90 and 270 degrees from north.
				x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 90) * PiRadians) * this.pCenterX);
				y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 90) * PiRadians) * this.pCenterY);
				OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 270) * PiRadians) * this.pCenterX);
				OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 270) * PiRadians) * this.pCenterY);
				g.DrawLine(oCompassOutlinePen, (float)(this.pCenterX + x), (float)(this.pCenterY + y), (float)(this.pCenterX + OppositeX), (float)(this.pCenterY + OppositeY));
				if (IsCompassVisible)
				{
					x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 90) * PiRadians) * (this.pCenterX - 5));
					y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 90) * PiRadians) * (this.pCenterY - 5));
					OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 270) * PiRadians) * (this.pCenterX - 5));
					OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 270) * PiRadians) * (this.pCenterY - 5));
					DrawCenteredText(g, "E", oCompassFont, oCompassBrush, this.pCenterX + x, this.pCenterY + y);
					DrawCenteredText(g, "W", oCompassFont, oCompassBrush, this.pCenterX + OppositeX, this.pCenterY + OppositeY);
				}

				// North-east and south-west spoke: 45 and 225 degrees.
				x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 45) * PiRadians) * this.pCenterX);
				y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 45) * PiRadians) * this.pCenterY);
				OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 225) * PiRadians) * this.pCenterX);
				OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 225) * PiRadians) * this.pCenterY);
				g.DrawLine(oCompassOutlinePen, (float)(this.pCenterX + x), (float)(this.pCenterY + y), (float)(this.pCenterX + OppositeX), (float)(this.pCenterY + OppositeY));
				if (IsCompassVisible)
				{
					x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 45) * PiRadians) * (this.pCenterX - 5));
					y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 45) * PiRadians) * (this.pCenterY - 5));
					OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 225) * PiRadians) * (this.pCenterX - 5));
					OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 225) * PiRadians) * (this.pCenterY - 5));
					DrawCenteredText(g, "NE", oCompassFont, oCompassBrush, this.pCenterX + x, this.pCenterY + y);
					DrawCenteredText(g, "SW", oCompassFont, oCompassBrush, this.pCenterX + OppositeX, this.pCenterY + OppositeY);
				}

				// South-east and north-west spoke: 135 and 315 degrees.
				x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 135) * PiRadians) * this.pCenterX);
				y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 135) * PiRadians) * this.pCenterY);
				OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 315) * PiRadians) * this.pCenterX);
				OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 315) * PiRadians) * this.pCenterY);
				g.DrawLine(oCompassOutlinePen, (float)(this.pCenterX + x), (float)(this.pCenterY + y), (float)(this.pCenterX + OppositeX), (float)(this.pCenterY + OppositeY));
				if (IsCompassVisible)
				{
					x = System.Convert.ToSingle(Math.Sin((HorizonRotation - 135) * PiRadians) * (this.pCenterX - 5));
					y = System.Convert.ToSingle(Math.Cos((HorizonRotation - 135) * PiRadians) * (this.pCenterY - 5));
					OppositeX = System.Convert.ToSingle(Math.Sin((HorizonRotation - 315) * PiRadians) * (this.pCenterX - 5));
					OppositeY = System.Convert.ToSingle(Math.Cos((HorizonRotation - 315) * PiRadians) * (this.pCenterY - 5));
					DrawCenteredText(g, "SE", oCompassFont, oCompassBrush, this.pCenterX + x, this.pCenterY + y);
					DrawCenteredText(g, "NW", oCompassFont, oCompassBrush, this.pCenterX + OppositeX, this.pCenterY + OppositeY);
				}
				// In BearingUp mode the direction of travel is always straight up, so a fixed
				// vertical line marks it.
				if (this.Orientation == OrientationMode.BearingUp)
				{
					g.DrawLine(this.oBearingLinePen, (float)this.pCenterX, (float)this.pCenterY, (float)this.pCenterX, 0);
				}

				// Without a receiver only the compass is shown. Adornments and the copy to screen
				// still run so the control stays consistent.
				if (this.oReceiver == null)
				{
					this.OnPaintAdornments(new System.Windows.Forms.PaintEventArgs(g, e.ClipRectangle));
					e.Graphics.DrawImage(OffScreenBitmap, 0, 0);
					g.Dispose();
					return;
				}

				// Arrow angle on screen. In NorthUp mode it points along the current bearing. In
				// BearingUp mode it points to the destination relative to the direction of travel:
				// bearing 90 with destination 90 gives d = 270 - 90 = 180, straight up.
				d = 0;
				switch (this.Orientation)
				{
					case OrientationMode.NorthUp:
						d = HorizonRotation - oBearing;
						break;
					case OrientationMode.BearingUp:
						d = HorizonRotation - oDestinationBearing;
						break;
				}

				// The arrow's shaft stops 10 pixels inside the ring.
				x = System.Convert.ToSingle(Math.Sin((d) * PiRadians) * (this.pCenterX - 10));
				y = System.Convert.ToSingle(Math.Cos((d) * PiRadians) * (this.pCenterY - 10));

				g.DrawLine(oBearingArrowPen, (float)this.pCenterX, (float)this.pCenterY, (float)(this.pCenterX + x), (float)(this.pCenterY + y));

				// The two head strokes run from the tip back to points 3° to either side at 20
				// pixels inside the ring.
				OppositeX = System.Convert.ToSingle(Math.Sin(((d - 3)) * PiRadians) * (this.pCenterX - 20));
				OppositeY = System.Convert.ToSingle(Math.Cos(((d - 3)) * PiRadians) * (this.pCenterY - 20));

				g.DrawLine(oBearingArrowPen, (float)(this.pCenterX + x), (float)(this.pCenterY + y), (float)(this.pCenterX + OppositeX), (float)(this.pCenterY + OppositeY));

				OppositeX = System.Convert.ToSingle(Math.Sin(((d + 3)) * PiRadians) * (this.pCenterX - 20));
				OppositeY = System.Convert.ToSingle(Math.Cos(((d + 3)) * PiRadians) * (this.pCenterY - 20));

				g.DrawLine(oBearingArrowPen, (float)(this.pCenterX + x), (float)(this.pCenterY + y), (float)(this.pCenterX + OppositeX), (float)(this.pCenterY + OppositeY));

				if (this.oReceiver.IsWaitingForData)
				{
					DrawCenteredText(g, "Acquiring, please wait...", oCompassFont, oCompassBrush, this.pCenterX, this.pCenterY);
				}

				int i;
				// Fix lines are drawn in a first pass so the icons drawn afterwards cover their
				// ends. A satellite with azimuth 0 or less gets no line, even when it has a fix.
				foreach (Satellite oSatellite in this.Receiver.Satellites)
				{
					i = oSatellite.Index;
					if (oSatellite.Azimuth.DecimalDegrees > 0 && oSatellite.IsFixObtained)
					{
						g.DrawLine(oFixLinePen, (float)(this.pCenterX + this.SatelliteX[i]), (float)(this.pCenterY + this.SatelliteY[i]), (float)this.pCenterX, (float)this.pCenterY);
					}
				}

				int PadX;
				int PadY;
				int SignalSize;
				double SignalX;
				double SignalY;
				foreach (Satellite oSatellite in this.oReceiver.Satellites)
				{
					i = oSatellite.Index;
					SignalX = this.pCenterX + this.SatelliteX[i];
					SignalY = this.pCenterY + this.SatelliteY[i];
					// Both tests are always evaluated. Only satellites with positive azimuth and
					// positive elevation get an icon; the rest are skipped without drawing
					// anything.
					if (oSatellite.Azimuth.DecimalDegrees > 0 & oSatellite.Elevation.DecimalDegrees > 0)
					{
						Brush SignalBrush = null;
						Pen SignalOutlinePen = null;
						// Any rating outside the four named cases is drawn with the Good colours.
						switch (oSatellite.SignalToNoiseRatio.Rating)
						{
							case SignalToNoiseRatioRating.None:
								SignalBrush = oNoSignalBrush;
								SignalOutlinePen = oNoSignalOutlinePen;
								break;
							case SignalToNoiseRatioRating.Poor:
								SignalBrush = oPoorSignalBrush;
								SignalOutlinePen = oPoorSignalOutlinePen;
								break;
							case SignalToNoiseRatioRating.Moderate:
								SignalBrush = oModerateSignalBrush;
								SignalOutlinePen = oModerateSignalOutlinePen;
								break;
							case SignalToNoiseRatioRating.Good:
								SignalBrush = oGoodSignalBrush;
								SignalOutlinePen = oGoodSignalOutlinePen;
								break;
							default:
								SignalBrush = oGoodSignalBrush;
								SignalOutlinePen = oGoodSignalOutlinePen;
								break;
						}
						// Icon sizes scale with the control. A 237-pixel square gives PadY 16 and
						// SignalSize 10: a circle 10 across on the satellite, plus two bars 5 wide
						// and 16 tall spanning x -10..-5 and +5..+10 from it.
						PadX = System.Convert.ToInt32(this.Width / 14.8125);
						PadY = System.Convert.ToInt32(this.Height / 14.8125);
						SignalSize = System.Convert.ToInt32(this.Width / 23.7);
						// The fills are drawn before the outlines so the outlines stay visible on
						// top.
						g.FillEllipse(SignalBrush, (float)(SignalX - (SignalSize / (double)2)), (float)(SignalY - (SignalSize / (double)2)), (float)SignalSize, (float)SignalSize);
						g.FillRectangle(SignalBrush, (float)(SignalX - SignalSize), (float)(SignalY - (PadY / (double)2)), (float)(SignalSize / (double)2), (float)PadY);
						g.FillRectangle(SignalBrush, (float)(SignalX + (SignalSize / (double)2)), (float)(SignalY - (PadY / (double)2)), (float)(SignalSize / (double)2), (float)PadY);
						g.DrawEllipse(SignalOutlinePen, (float)(SignalX - (SignalSize / (double)2)), (float)(SignalY - (SignalSize / (double)2)), (float)SignalSize, (float)SignalSize);
						g.DrawRectangle(SignalOutlinePen, (float)(SignalX - SignalSize), (float)(SignalY - (PadY / (double)2)), (float)(SignalSize / (double)2), (float)PadY);
						g.DrawRectangle(SignalOutlinePen, (float)(SignalX + (SignalSize / (double)2)), (float)(SignalY - (PadY / (double)2)), (float)(SignalSize / (double)2), (float)PadY);
						if (this.IsSatellitePrcVisible)
						{
							if (this.oPseudoRandomCodeFont == null)
							{
								oPseudoRandomCodeFont = new Font("Microsoft Sans Serif", 8.25F);
							}
							// The Prc label is centred PadY pixels below the icon's centre. The
							// invariant culture keeps the digits in the same form under every
							// locale.
							DrawCenteredText(g, oSatellite.PseudoRandomCode.ToString(CultureInfo.InvariantCulture), oPseudoRandomCodeFont, oPrcBrush, SignalX, SignalY + PadY);
						}
					}
				}
				// The whole bitmap is copied at 0,0, not just the clip rectangle. Graphics g is
				// disposed only after the copy.
				this.OnPaintAdornments(new System.Windows.Forms.PaintEventArgs(g, e.ClipRectangle));
				e.Graphics.DrawImage(OffScreenBitmap, 0, 0);
				g.Dispose();
			}
			catch (Exception oError)
			{
				throw oError;
			}
		}

		/// <summary>
		/// Shared by every event whose only effect is a changed picture.
		/// </summary>
		private void SatelliteViewer_NeedRedraw(System.Object sender, System.EventArgs e)
		{
			Invalidate();
		}

		~SatelliteViewer()
		{
			oReceiver = null;
		}
		#endregion

		#region " === PRIVATE METHODS / SUBROUTINES / FUNCTIONS === "

		/// <summary>
		/// Converts azimuth and elevation into a pixel offset from the centre, using the same
		/// HorizonRotation - azimuth angle as the compass so satellites turn with the rose. The
		/// radius is (90 - elevation) / 90 of the half-size: 90° lands at the centre and 0° on the
		/// ring. Example in NorthUp with CenterX 100, azimuth 90, elevation 30: the angle is 90°
		/// and the distance 60, so X = 60 * 100/90 ≈ 66.7 and Y = 0, two thirds of the way to the
		/// right edge.
		/// </summary>
		private void CalculateSatellite(Satellite Satellite)
		{
			double Bearing = 0;
			switch (this.Orientation)
			{
				case OrientationMode.NorthUp:
					Bearing = System.Convert.ToSingle((180 - Satellite.Azimuth.DecimalDegrees) * PiRadians);
					break;
				case OrientationMode.BearingUp:
					Bearing = System.Convert.ToSingle((180 + oBearing - Satellite.Azimuth.DecimalDegrees) * PiRadians);
					break;
			}

			// A negative elevation gives a distance over 90, outside the ring. OnPaint never draws
			// such a satellite.
			double Distance = System.Convert.ToSingle(90 - Satellite.Elevation.DecimalDegrees);
			SatelliteX[Satellite.Index] = System.Convert.ToSingle(Math.Sin(Bearing) * Distance * (this.CenterX / 90));
			SatelliteY[Satellite.Index] = System.Convert.ToSingle(Math.Cos(Bearing) * Distance * (this.CenterY / 90));
		}

		/// <summary>
		/// Handles both azimuth and elevation changes, because either one moves the satellite.
		/// </summary>
		private void oReceiver_SatelliteAzimuthChanged(object sender, SatelliteEventArgs e)
		{
			CalculateSatellite(e.Satellite);
			Invalidate();
		}

		/// <summary>
		/// Fix, Prc and signal changes do not move a satellite, so only a repaint is needed.
		/// </summary>
		private void oReceiver_SatelliteChanged(object sender, SatelliteEventArgs e)
		{
			Invalidate();
		}


		/// <summary>
		/// Goes through the Bearing property so the cached offsets are recomputed. The property
		/// skips unchanged values, and the Invalidate here still repaints in that case.
		/// </summary>
		private void oReceiver_BearingChanged(object sender, AzimuthEventArgs e)
		{
			this.Bearing = System.Convert.ToSingle(e.Azimuth.DecimalDegrees);
			Invalidate();
		}

		#endregion

		#region " === HELPER / UTILITY / EXTENSION ROUTINES === "

		/// <summary>
		/// Disposes the pens and brushes this control created. The fonts are left alone: the
		/// constructor took them from the control's own Font object.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				oFixLinePen.Dispose();
				oCompassBrush.Dispose();
				oPrcBrush.Dispose();
				oBearingArrowPen.Dispose();
				oBearingLinePen.Dispose();
				oCompassOutlinePen.Dispose();
				oNoSignalOutlinePen.Dispose();
				oNoSignalBrush.Dispose();
				oPoorSignalOutlinePen.Dispose();
				oPoorSignalBrush.Dispose();
				oModerateSignalOutlinePen.Dispose();
				oModerateSignalBrush.Dispose();
				oGoodSignalOutlinePen.Dispose();
				oGoodSignalBrush.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion
	}
}
