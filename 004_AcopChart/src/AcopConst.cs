/*
 * Holds the chart's shared numeric codes and limits as static fields, plus two helpers: log_check,
 * which floors values before a logarithm, and createStroke, which turns a color, width and style
 * code into a GDI+ pen.
 */
namespace AcopChart {
	using System;
	using Drawing = System.Drawing;
	
	internal class AcopConst {
		// record of time scales
		protected internal static int N_TIME=7;
		/// <summary>
		/// timeMax, timeScale and timeStr are parallel arrays of N_TIME entries, indexed by the
		/// tScale_ codes below.
		/// </summary>
		protected internal static int[] timeMax=new int[]{1000,100,100,100,100,20,68};
		/// <summary>
		/// Seconds per unit for each time scale; for example, index 2 (Minutes) is 60 and index 3
		/// (Hours) is 3600.
		/// </summary>
		protected internal static double[] timeScale=new double[]{0.001,1,60,3600,86400,2.592E6,31536000.0};
		protected internal static String[] timeStr=new String[]{"MilliSeconds", "Seconds",
							"Minutes", "Hours", "Days","Months","Years"};

		// index to time sclaes
		public static int tScale_ms=0;
		public static int tScale_second=1;
		public static int tScale_minute=2;
		public static int tScale_hour=3;
		public static int tScale_day=4;
		public static int tScale_month=5;
		public static int tScale_year=6;

		//-------------------------------------
		// allocated space
		public static int MAX_PERSIST=10;
		public static int MAX_DISPLAY=100;
		protected internal static int MAX_TEXT=100;
		public static int N_DEF_DISPLAY=20;
		protected internal static int TEXT_MOVE=3;
		protected internal static int lengthZoom=20;
		// allowed limits
		protected internal static int MAX_BACKGROUND_REGION=16;
		protected internal static int MAX_AXIS=2;
		/// <summary>
		/// Largest point count that AcopFFT.fFT accepts, 524288; any larger request returns -1.
		/// </summary>
		protected internal static int max_points = 65536*8;
		
		// values to determine singularity.
		protected internal static double zero_check=1E-30;

		// values to determine a new window to print
		protected internal static int NEW_PRINT_WINDOW=4;
		protected internal static int NEW_TEXT_WINDOW=3;
		protected internal static int NEW_ZOOM_WINDOW=2;
		protected internal static int NEW_MOVE_WINDOW=1;

		// values for FFT in display
		protected internal static int FFT_SPEKTRUM=1;
		/// <summary>
		/// AcopFFT.fFT tests mode &lt; FFT_SP, so these codes must keep their order. Codes 1 and 2,
		/// like FFT_REAL and FFT_IMAGINARY, yield only bins 0 to n/2, while FFT_SP and FFT_RI pack
		/// a second quantity into the upper half.
		/// </summary>
		protected internal static int FFT_PHASE=2;
		protected internal static int FFT_SP=3;
		protected internal static int FFT_RI=4;
		protected internal static int FFT_REAL=5;
		protected internal static int FFT_IMAGINARY=6;
		/// <summary>
		/// The only code that sends AcopFFT down its inverse path, which reads its input in the
		/// FFT_RI packed layout.
		/// </summary>
		protected internal static int FFT_RI_INVERSE=7;

		// statistics / fit
		protected internal static int FFT_DIFFER_STATISTIC=8;
		protected internal static int FFT_INTEGRAL_STATISTIC=9;
		protected internal static int FFT_LINE_FIT=10;
		protected internal static int FFT_EXPONENTIAL_FIT=11;
		protected internal static int FFT_GAUSSIAN_FIT=12;
		protected internal static int FFT_POLYNORM_QUADRTIC_FIT=13;
		protected internal static int FFT_POLYNORM_CUBIC_FIT=14;
		protected internal static int FFT_POLYNORM_QUARTIC_FIT=15;
		
		// drawing modes
		public static int mode_polyline=0;
		public static int mode_barline=1;
		public static int mode_histogram=2;
		public static int mode_dots=3;
		public static int mode_histogram_rastoring=4;
		public static int mode_rectangle=5;
		public static int mode_circle=6;
		public static int mode_textbox=7;
		public static int mode_polyline_dots=8;
		public static int mode_barline_dots=9;
		public static int mode_histogram_dots=10;
		public static int mode_histogram_rastoring_dots=11;
		public static int mode_barline_histo=12;
		public static int mode_barline_histo_dots=13;
		public static int mode_polyline_cross=14;
		public static int mode_annotation=15;
		public static int mode_status=16;
		public static int mode_barline_ganttplot=17;
		public static int mode_barline_bit=18;
		
		// line styles
		public static int PS_SOLID=0;
		public static int PS_DASH=1;
		/// <summary>
		/// Default style that AcopAxis gives to newly allocated reference lines.
		/// </summary>
		public static int PS_DOT=2;
		public static int PS_DASH_DOT=3;
		public static int PS_DASH_DOT_DOT=4;

		/// <summary>
		/// Any value below 1e-18, zero and negatives included, becomes 1e-19, so a base-10 log
		/// gives -19 instead of negative infinity or NaN.
		/// </summary>
		protected internal static double log_check(double x) {
			if( x<1e-18 )
				x=1e-19;
			return x;
		}
		
		//---------------------------------------
		// create stroke
		protected internal static Drawing.Pen createStroke(Drawing.Color c, float penWidth, int penStyle) {
			// The caller owns the returned pen; AcopAxis disposes the previous pen in a slot
			// before storing a new one.
			Drawing.Pen p=new Drawing.Pen(c, penWidth);

			if( penStyle==PS_SOLID )
				p.DashStyle=Drawing.Drawing2D.DashStyle.Solid;
			else if( penStyle==PS_DASH ) {
				p.DashStyle=Drawing.Drawing2D.DashStyle.Dash;
				// Dash patterns are in multiples of the pen width: here 6 on, 2 off.
				float[] df={6, 2};
				p.DashPattern=df;
			}
			else if( penStyle==PS_DOT ) {
				p.DashStyle=Drawing.Drawing2D.DashStyle.Dot;
				float[] df={2,2};
				p.DashPattern=df;
			}
			else if( penStyle==PS_DASH_DOT ) {
				p.DashStyle=Drawing.Drawing2D.DashStyle.DashDot;
				float[] df={6,2,2,2};
				p.DashPattern=df;
			}
			else {
				// Any code other than 0 to 3 is drawn dash-dot-dot, unknown values as well as
				// PS_DASH_DOT_DOT.
				p.DashStyle=Drawing.Drawing2D.DashStyle.DashDotDot;
				float[] df={6,2,2,2,2,2};
				p.DashPattern=df;
			}
			return p;
		}
	}

}
