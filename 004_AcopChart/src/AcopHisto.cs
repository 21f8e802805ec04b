/*
 * Holds one trace of the chart owned by an Acop object, and loads, transforms, maps to pixels,
 * fits and paints that trace. setHisto sizes the data buffers and fills them, then records the
 * shift, scale, invert, bit-display, pen, leading-edge and marker settings it used. updateScreen
 * later writes new samples into the same buffers as a circular buffer and applies those stored
 * settings, so appended data matches the first load. Either it asks the owner for a full redraw or
 * it recomputes pixels for the changed span and repaints only that strip. mapScreen, setwrapindex
 * and makePolyArray fill the shared ix, iy, dispOn, dispxOn, dispyOn, dispindex and wrap fields,
 * and drawhist reads them, so the mapping must run before painting. The fitting helpers solve
 * least-squares normal equations by Cramer's rule and refine exponential and Gaussian fits with
 * Gauss-Newton steps.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;

namespace AcopChart
{
	public class AcopHisto
	{
		/// <summary>
		/// Brush in the current pen color, rebuilt by keephisto and setHisto when the color
		/// changes; used for fills, point marks and annotation text.
		/// </summary>
		protected SolidBrush ANNOTATION_STRING_BRUSH;

		/// <summary>
		/// Position of this trace in the owner, recorded into acop.m_histstart, lastTagHisto and
		/// lastDisp when data is written.
		/// </summary>
		protected int hisIndex;
		/// <summary>
		/// Buffer length in points, not the number of supplied samples: setHisto sets it to the
		/// larger of the data length and maxNumber, capped at AcopConst.max_points, and every index
		/// wraps modulo this value.
		/// </summary>
		protected internal int npoints;
		/// <summary>
		/// Set to 1 once updateScreen has written data and to 0 when setHisto reallocates; drawhist
		/// paints nothing while it is 0.
		/// </summary>
		protected internal int displayON;
		protected internal int number;
		/// <summary>
		/// When nonzero, marker values are kept in markery and drawMarker paints them.
		/// </summary>
		protected internal int markerFlag;
		/// <summary>
		/// 1 makes loadMarker snapshot the current y and iy; any other nonzero value remaps the
		/// stored marker values; a mapping pass resets it to 0.
		/// </summary>
		protected internal int marker_ary_cpy;
		/// <summary>
		/// Half-size in pixels of dots, squares, rectangles and circles, computed by setExtent.
		/// </summary>
		protected internal int xextent;
		protected internal int yextent;
		protected internal int lockFlag;
		/// <summary>
		/// Display mode; it decides both how visibility flags are computed and which branch of
		/// drawhist paints the trace.
		/// </summary>
		protected internal int dismode;
		/// <summary>
		/// When nonzero a barline is drawn as a step whose riser sits halfway between two samples
		/// instead of at the next sample.
		/// </summary>
		protected internal int disBarHisto;
		/// <summary>
		/// Point marks on lines: 0 none, 2 an X cross in polyline mode, any other nonzero value a
		/// filled square.
		/// </summary>
		protected internal int disDots;
		/// <summary>
		/// 1 when setHisto received x labels.
		/// </summary>
		protected internal int xlabON;
		/// <summary>
		/// Number of nonzero entries in disable, kept in step as flags are set and cleared; 0 lets
		/// loops skip per-point checks.
		/// </summary>
		protected internal int disFlag;
		protected internal int xlabLength;
		/// <summary>
		/// First buffer index in display order; 0 when the x axis is not wrapped.
		/// </summary>
		protected internal int wrapindex;
		/// <summary>
		/// 0 for no wrap shift; negative -(wrapindex+1) means indices from wrapindex on are shifted
		/// by one wrap span, positive means indices below it are shifted the other way (see
		/// correctWrapPosition).
		/// </summary>
		protected internal int wraphigh;
		/// <summary>
		/// Last padded x range found by getMaxWindow; the sentinels -1.7e+308 and 1.7e+308 set at
		/// reallocation mean no range yet.
		/// </summary>
		protected double originxmin;
		protected double originxmax;
		protected internal int penStyle;
		protected internal int penWidth;
		protected internal int halfWidth;
		/// <summary>
		/// Pen for the trace; tmpPen and tmpColor cache one extra pen so runs of points sharing a
		/// tag or error color reuse it instead of building a pen per point.
		/// </summary>
		protected Pen stroke;
		protected Pen tmpPen;
		protected internal Color penColor;
		protected internal Color tmpColor;
		protected int pixelWidth;
		/// <summary>
		/// Owner supplying the scales (sca[0] x, sca[1] y, sca[2] for a bound secondary y), frame
		/// geometry, tag buffers and display settings.
		/// </summary>
		private Acop acop;
		/// <summary>
		/// Created by setHisto only when an FFT mode between 1 and AcopConst.FFT_RI_INVERSE is
		/// selected.
		/// </summary>
		private AcopFFT acopfft;
		/// <summary>
		/// Text lines when setHisto received string data; read by mapScreen in textbox mode.
		/// </summary>
		protected string[] str;
		/// <summary>
		/// Percent factor for dot half-size by pen width 0 to 7; width 4 gives 4 * 130 / 100 = 5
		/// pixels.
		/// </summary>
		private int[] dotsScale = new int[] { 200, 200, 150, 140, 130, 120, 110, 105 };
		/// <summary>
		/// Pixel x per buffer index, already offset by the frame's xleft.
		/// </summary>
		protected internal int[] ix;
		protected internal int[] iy;
		/// <summary>
		/// Pixel y of the stored marker values, clamped 20 pixels outside the plot like histogram
		/// bars.
		/// </summary>
		protected internal int[] imy;
		/// <summary>
		/// Data in user units after shift, scale, inversion and bit mapping; the buffer wraps at
		/// npoints.
		/// </summary>
		protected internal double[] x;
		protected internal double[] y;
		/// <summary>
		/// Snapshot of y taken when marker_ary_cpy is 1, so a marker can show an earlier trace.
		/// </summary>
		protected double[] markery;
		/// <summary>
		/// 1 when a point is painted; in barline mode it is the product of dispxOn and dispyOn.
		/// </summary>
		protected int[] dispOn;
		/// <summary>
		/// Barline: 1 when x (dispxOn) or y (dispyOn) is inside the scale. Polyline: dispxOn is a
		/// bit mask of sides the point lies beyond (1 left, 2 right, 4 below, 8 above) and dispyOn
		/// is 1 when the point is inside and counted in polycounter.
		/// </summary>
		protected int[] dispxOn;
		protected int[] dispyOn;
		/// <summary>
		/// Nonzero marks a point that is not painted: unsupplied buffer slots, user-disabled points
		/// and the leading-edge gap.
		/// </summary>
		protected internal char[] disable;
		/// <summary>
		/// Polyline runs: start index and point count per run, with -1 after the last start.
		/// </summary>
		protected int[] dispindex;
		protected int[] dispnumber;
		/// <summary>
		/// Per-point tag colors; setHisto publishes this same array as acop.pTagColorArray.
		/// </summary>
		protected internal Color[] m_tagColorArray;
		protected internal string[] xlab;
		/// <summary>
		/// Rectangle and circle size in user units; setExtent halves them and converts to pixels.
		/// </summary>
		protected internal double xext;
		protected internal double yext;
		/// <summary>
		/// Rectangle mode fills when true and draws outlines when false.
		/// </summary>
		protected internal bool colorfilled;
		/// <summary>
		/// Barline fill: 0 draws lines, negative fills from the point down to the plot bottom,
		/// positive fills from the plot top down to the point.
		/// </summary>
		protected internal int barlineColorFilled;
		/// <summary>
		/// X order: 0 rising, 1 falling from the start and never rising again, 2 or more otherwise;
		/// at 2 or more the repaint strip is taken from the min and max of the shown x.
		/// </summary>
		protected internal int xaryFlag;
		protected int format;

		/// <summary>
		/// Settings captured by setHisto so updateScreen transforms appended samples the same way
		/// even if the owner's settings changed since.
		/// </summary>
		protected bool saveInvert;
		protected int DrawDataSize;
		protected double saveYShift;
		protected double saveYScale;
		protected double saveXShift;
		protected double saveXScale;
		/// <summary>
		/// 0 plain values, 1 Gantt mapping where any nonzero integer part becomes base plus height,
		/// 2 bit-mask mapping.
		/// </summary>
		protected int saveBitDisplayMode;
		protected double saveGanttBitDisplayBase;
		protected double saveGanttBitDisplayHeight;
		protected int saveBitDisplayMask;
		/// <summary>
		/// Pixel y of the Gantt base computed by mapScreen; Gantt bars are filled down to it.
		/// </summary>
		protected int mapedBase;
		/// <summary>
		/// 1 when the display mode uses per-point tag colors.
		/// </summary>
		protected internal short tagHist;
		protected internal short initTagBuffer;
		protected internal Color tagColor;
		/// <summary>
		/// Pen color used when the tag buffer was last set up; entries still holding it are
		/// recolored when the pen color changes.
		/// </summary>
		protected internal Color vorColor;
		protected internal bool yScaleEnable;
		/// <summary>
		/// When true, points outside err_xmin..err_xmax or err_ymin..err_ymax are painted in
		/// errorColor.
		/// </summary>
		protected internal bool errWindowEnable;
		protected internal Color errorColor;
		protected internal double err_xmin;
		protected internal double err_xmax;
		protected internal double err_ymin;
		protected internal double err_ymax;
		/// <summary>
		/// Number of samples actually supplied to setHisto; buffer slots beyond it are filled and
		/// disabled.
		/// </summary>
		protected int arrpoints;
		/// <summary>
		/// Buffer index where the next appended block starts; it can equal npoints after a full
		/// load.
		/// </summary>
		protected int nextPos;
		/// <summary>
		/// Leading-edge gap: number of points kept disabled just ahead of the newest data; cleared
		/// when it would fill the whole buffer.
		/// </summary>
		protected int gaps;
		/// <summary>
		/// 0 shifts old data toward the front when an append would overrun the buffer; nonzero
		/// keeps writing around the buffer and re-disables the gap ahead of the new data.
		/// </summary>
		protected int moving;
		/// <summary>
		/// Copy of acop.FFT: 1 to AcopConst.FFT_RI_INVERSE run a transform, larger values run
		/// applyStatisticOrFit.
		/// </summary>
		protected int fFT;
		/// <summary>
		/// Buffer index of the newest appended point, where the leading-edge marker is drawn.
		/// </summary>
		protected internal int edgeIndex;
		/// <summary>
		/// Leading-edge marker bits: 1 draws a horizontal bar, 2 a vertical bar.
		/// </summary>
		protected internal int edgeMode;
		protected Pen edgeStroke;
		protected int edgeStyle;
		protected int edgeWidth;
		protected Color edgeColor;
		/// <summary>
		/// -1 until drawLeadingEdgeMarker first turns the extents into fractions of the axis;
		/// setHisto resets them so new scales are picked up.
		/// </summary>
		protected double edgePercentX;
		protected double edgePercentY;
		protected double edgeExtentX;
		protected double edgeExtentY;
		/// <summary>
		/// Pixel width of the leading-edge marker; above 2 it widens the repaint strip in
		/// updateScreen.
		/// </summary>
		protected int edgePixel;
		/// <summary>
		/// Pen for markers in the non-default marker mode, rebuilt only when width, style or color
		/// change.
		/// </summary>
		protected Pen mStroke;
		protected int markerStyle;
		protected int markerWidth;
		protected Color markerColor;
		protected int markerMode;
		protected double markerExtentX;
		protected double markerExtentY;
		protected double markerPercentX;
		protected double markerPercentY;
		/// <summary>
		/// Number of polyline points currently inside the window; mapScreen and updateScreen adjust
		/// it as dispyOn flips.
		/// </summary>
		protected int polycounter;
		//	Remote Y Axis
		protected internal bool yReferenceEnable;
		//	Secondary Y Axis
		protected internal bool bindSecondaryY;

		/// <summary>
		/// Fit output: [0] holds the mode, the next entries the coefficients; the exponential fit
		/// also stores its iteration count at [5] and per-parameter shrink counters at [6..8], the
		/// Gaussian fit at [6] and [7..10].
		/// </summary>
		protected internal double[] curveFitResults;

		NumberFormatInfo nfi = new NumberFormatInfo();

		/// <summary>
		/// Shared by every instance; annotation marks are a gray 15 by 15 box with an "i" drawn in
		/// the trace's brush.
		/// </summary>
		static FontFamily histFont = new FontFamily("Arial");
		static Font ANNOTATION_FONT = new Font(histFont, 15, FontStyle.Bold);
		static string ANNOTATION_TEXT = "i";
		static Color ANNOTATION_COLOR = Color.FromArgb(200, 200, 200);
		static SolidBrush ANNOTATION_BRUSH = new SolidBrush(ANNOTATION_COLOR);

		/// <summary>
		///     Constructor for AcopHisto.  Creates a histogram buffer.
		/// 
		///     (May only be called by Acop object.)
		///
		///     Returns: Nothing
		/// </summary>
		public AcopHisto(Acop acop, int index)
		{
			// Buffers stay null until setHisto allocates them, so no other method may run first.
			this.acop = acop;
			npoints = 0;
			y = null;
			hisIndex = index;
			curveFitResults = new double[100];
			nfi.NumberDecimalSeparator = ".";
		}

		/// <summary>
		/// Works on a row-major dimens by dimens copy and returns 0 with the determinant in
		/// pOut[0], or -1 without writing pOut when dimens is below 2. For [[1,2],[3,4]] row 1 is
		/// the pivot, the swap makes cross -1, times 3 gives -3, elimination leaves 2/3, and -3 *
		/// 2/3 = -2.
		/// </summary>
		protected int calcDeterminant(double[] matrix, int dimens, double[] pOut)
		{
			int i, j, k, pivot;
			double factor;
			double cross = 1;
			double[] m = new double[dimens * dimens];

			if (dimens < 2) return -1;
			// Gaussian elimination with partial pivoting on a copy: the determinant is the
			// product of the pivots, its sign changed at each row swap.
			Array.Copy(matrix, m, dimens * dimens);
			for (i = 0; i < dimens && cross != 0; i++) {
				pivot = i;
				for (j = i + 1; j < dimens; j++)
					if (Math.Abs(m[j * dimens + i]) > Math.Abs(m[pivot * dimens + i])) pivot = j;
				if (pivot != i) {
					cross = -cross;
					for (k = 0; k < dimens; k++) {
						factor = m[i * dimens + k];
						m[i * dimens + k] = m[pivot * dimens + k];
						m[pivot * dimens + k] = factor;
					}
				}
				cross *= m[i * dimens + i];
				// Testing cross here stops elimination once a zero pivot has made the product
				// zero, so the division never uses that zero pivot.
				for (j = i + 1; j < dimens && cross != 0; j++) {
					factor = m[j * dimens + i] / m[i * dimens + i];
					for (k = i; k < dimens; k++)
						m[j * dimens + k] -= factor * m[i * dimens + k];
				}
			}
			pOut[0] = cross;
			return 0;
		}

		/// <summary>
		/// Solves matDiv * result = vector by Cramer's rule: each unknown is the determinant of
		/// matDiv with one column replaced by vector, divided by det(matDiv). matTmp is scratch of
		/// n*n entries, and the return is 0 or the first nonzero code from calcDeterminant.
		/// </summary>
		protected int matrixCalculation(double[] matDiv, double[] matTmp, double[] vector, double[] result, int n)
		{

			double[] det = new double[] { 0 };
			double[] tmp = new double[] { 0 };
			int x, y;
			int count = calcDeterminant(matDiv, n, det);
			if (count == 0) {
				for (x = 0; x < n; x++) {

					Array.Copy(matDiv, 0, matTmp, 0, n * n);

					// Overwrites column x of the fresh copy with the right-hand side.
					for (y = 0; y < n; y++)
						matTmp[y * n + x] = vector[y];

					count = calcDeterminant(matTmp, n, tmp);
					if (count != 0) break;
					result[x] = tmp[0] / det[0];

				}
			}
			return count;
		}

		/// <summary>
		/// Least-squares polynomial of degree dimension from the normal equations. Coefficients
		/// come out highest power first: fitParameter[0] multiplies x^dimension and
		/// fitParameter[dimension] is the constant, and fitParameter[dimension+1] receives the
		/// residual root mean square, so it needs dimension+2 entries. Returns -1 for degree below
		/// 1, -2 for too few points, -3 for short arrays, else the solver's code.
		/// </summary>
		protected int polyfit(double[] xin, double[] yin, int length,
					 int dimension, double[] fitParameter)
		{
			if (dimension < 1) return -1;
			if (length <= dimension) return -2;
			if (xin.Length < length || yin.Length < length) return -3;

			double[] matDiv, matTmp, vector, result;
			double yval, xval, err;
			int dims = dimension + 1;
			matDiv = new double[dims * dims];
			vector = new double[dims];
			matTmp = new double[dims * dims];
			result = new double[dims];
			yval = 0;
			int i, j, k;

			// Row i pairs with power dims-1-i; for a line (dims 2) vector is {Σxy, Σy} and matDiv
			// is {{Σx², Σx}, {Σx, n}}.
			for (i = 0; i < dims; i++) {
				vector[i] = 0;
				for (k = 0; k < length; k++) {
					vector[i] += yin[k] * (Math.Pow(xin[k], dims - i - 1));
				}

				for (j = 0; j < dims; j++) {
					// Only the upper triangle is summed; a lower entry copies its mirror, which an
					// earlier row already filled because j runs over all columns of every row.
					if (i <= j) {
						for (k = 0; k < length; k++) {
							matDiv[i * dims + j] +=
								   Math.Pow(xin[k], dims - j - 1) *
								   Math.Pow(xin[k], dims - i - 1);
						}
					} else matDiv[i * dims + j] = matDiv[j * dims + i];
				}
			}
			int ret = matrixCalculation(matDiv, matTmp, vector, result, dims);
			Array.Copy(result, 0, fitParameter, 0, dims);
			//----> calculate MSE
			err = 0;
			// Starts from the constant term and walks toward higher powers, raising xval by one
			// power per step, to subtract the fitted value from each sample.
			for (k = 0; k < length; k++) {
				yval = yin[k] -
						 fitParameter[dims - 1];
				xval = 1;
				for (j = dims - 2; j >= 0; j--) {
					xval *= xin[k];
					yval -= fitParameter[j] * xval;
				}
				err += (yval * yval);
			}
			// Divides by the degrees of freedom, samples minus coefficients, before the square
			// root.
			fitParameter[dims] = Math.Sqrt(err / (length - dims));

			return ret;
		}

		/// <summary>
		/// One Gauss-Newton step. Mode 1 fits A*exp(-(x-B)²/(2C²)) + D with center fitParameter[1]
		/// and width fitParameter[2]; otherwise A*exp(Bx) + C. The solved parameter increments
		/// replace fitParameter[0..dims-1], so the caller must add them to its saved values, and
		/// fitParameter[dims] gets the residual root mean square before the step.
		/// </summary>
		protected int gaussianNonLinearFit(double[] xin, double[] yin,
								int length, int mode, double[] fitParameter)
		{
			double[] matDiv;
			double[] matTmp;
			double[] vector;
			double[] result;
			double err = 0;
			double detY;

			int ret = 0;
			int dims;
			int i, j, k;
			double A = fitParameter[0];
			double B = fitParameter[1];
			double C = fitParameter[2];

			if (mode == 1) {
				dims = 4;
			} else dims = 3;
			matDiv = new double[dims * dims];
			matTmp = new double[dims * dims];
			vector = new double[dims];
			result = new double[dims];

			//nonlinear least square method
			err = 0;
			// Each point's Jacobian row is rebuilt for every i, but only entry i is used, to
			// accumulate row i of JᵀJ and of Jᵀr.
			for (i = 0; i < dims; i++) {
				vector[i] = 0;
				for (k = 0; k < length; k++) {
					if (mode == 1) {
						detY = Math.Exp(-0.5 * Math.Pow((xin[k] - B), 2) / Math.Pow(C, 2));
						detY = yin[k] - A * detY - fitParameter[3];
						// Partial derivatives of the Gaussian with respect to amplitude, center,
						// width and offset.
						vector[0] = Math.Exp(-0.5 * Math.Pow((xin[k] - B), 2) / Math.Pow(C, 2));
						vector[1] = A * (xin[k] - B) / Math.Pow(C, 2) *
							 Math.Exp(-0.5 * Math.Pow((xin[k] - B), 2) / Math.Pow(C, 2));
						vector[2] = A * Math.Pow(xin[k] - B, 2) / Math.Pow(C, 3) *
							 Math.Exp(-0.5 * Math.Pow((xin[k] - B), 2) / Math.Pow(C, 2));
						vector[3] = 1;
					} else {
						// Partial derivatives of the exponential with respect to amplitude, rate
						// and offset.
						detY = Math.Exp(B * xin[k]);
						detY = yin[k] - A * detY - C;
						vector[0] = Math.Exp(B * xin[k]);
						vector[1] = A * Math.Exp(B * xin[k]) * xin[k];
						vector[2] = 1;
					}
					// result starts zeroed by allocation and collects Jᵀ times the residual, the
					// right-hand side of the step.
					result[i] += vector[i] * detY;
					for (j = 0; j < dims; j++) {
						if (i <= j) {
							matDiv[i * dims + j] += vector[i] * vector[j];
						} else matDiv[i * dims + j] = matDiv[j * dims + i];
					}
					// Residuals are summed only in the first pass so each point counts once.
					if (i == 0) err += (detY * detY);
				}
			}
			err = Math.Sqrt(err / (length - dims));
			ret = matrixCalculation(matDiv, matTmp, result, fitParameter, dims);
			fitParameter[dims] = err;
			return ret;
		}

		/// <summary>
		/// Picks the model: a line fits y directly; exponential and Gaussian fit ln(y) with degree
		/// 1 or 2, which gives finite coefficients only when every y is positive; quadratic and
		/// cubic map to degree 2 and 3, and any other mode to 4.
		/// </summary>
		protected int curveFit(int npoints, double[] x, double[] y, int fftMode, double[] fitResults)
		{
			int ret;
			int i;
			double[] tmpY;
			int dimension;
			// first fit the parameter of the curve
			if (fftMode == AcopConst.FFT_LINE_FIT) {
				ret = polyfit(x, y, npoints, 1, fitResults);
			} else if (fftMode == AcopConst.FFT_EXPONENTIAL_FIT ||
				  fftMode == AcopConst.FFT_GAUSSIAN_FIT) {
				tmpY = new double[npoints];
				for (i = 0; i < npoints; i++) tmpY[i] = Math.Log(y[i]);
				ret = polyfit(x, tmpY, npoints,
						fftMode == AcopConst.FFT_EXPONENTIAL_FIT ? 1 : 2, fitResults);
			} else {
				if (fftMode == AcopConst.FFT_POLYNORM_QUADRTIC_FIT) dimension = 2;
				else if (fftMode == AcopConst.FFT_POLYNORM_CUBIC_FIT) dimension = 3;
				else dimension = 4;
				ret = polyfit(x, y, npoints, dimension, fitResults);
			}
			return ret;
		}

		/// <summary>
		/// Replaces y in place with the fitted curve, or with histogram counts for the statistic
		/// modes, and records fit details in curveFitResults. Modes outside the range ending at
		/// AcopConst.FFT_POLYNORM_QUARTIC_FIT and starting after AcopConst.FFT_RI_INVERSE return
		/// -1.
		/// </summary>
		protected int applyStatisticOrFit(int fftMode)
		{
			double A, B, C, D;
			double[] result, lastResult, prevStep;
			int ret = 0;
			int i, j;
			int trynum, divCount;
			int[] divcounter;

			double err;
			int mode = 0;
			int maxTries = 300;

			if (fftMode > AcopConst.FFT_POLYNORM_QUARTIC_FIT || fftMode <= AcopConst.FFT_RI_INVERSE) return -1;

			if (fftMode >= AcopConst.FFT_LINE_FIT &&
				  fftMode <= AcopConst.FFT_POLYNORM_QUARTIC_FIT) {
				// Coefficients from the direct fit are copied before the error check, so
				// curveFitResults holds them even when the solver reports a failure.
				curveFitResults[0] = fftMode;
				//allocate temp memory
				result = new double[20];
				lastResult = new double[20];
				prevStep = new double[20];
				divcounter = new int[20];
				for (i = 0; i < 20; i++) result[i] = 0;
				ret = curveFit(npoints, x, y, fftMode, result);
				Array.Copy(result, 0, curveFitResults, 1, 20);

				A = result[0];
				B = result[1]; //line any fit

				if (ret != 0) {
					return ret;
				}
				if (fftMode == AcopConst.FFT_LINE_FIT) {
					for (i = 0; i < npoints; i++) {
						y[i] = A * x[i] + B;
					}
				} else if (fftMode == AcopConst.FFT_EXPONENTIAL_FIT) { //exponent 
					//exponent fit
					result[0] = Math.Exp(B);
					result[1] = A;
					result[2] = 0;
					err = 1e-10;

					// Up to 300 steps; each saves the parameters, computes increments and adds
					// them back.
					for (trynum = 0; trynum < maxTries; trynum++) {
						Array.Copy(result, 0, lastResult, 0, 20);
						gaussianNonLinearFit(x, y, npoints, mode, result);

						// Counts parameters whose increment fell below 1e-10; all three mark
						// convergence.
						divCount = 0;
						for (i = 0; i < 3; i++) {
							if (Math.Abs(result[i]) < err) divCount++;
						}

						// Each shrink counter grows while a parameter's increment keeps shrinking
						// in magnitude and resets when it grows.
						for (i = 0; i < 3; i++) {
							if (trynum == 0) {
								divcounter[i] = 0;
							} else if (Math.Abs(result[i]) > Math.Abs(prevStep[i])) divcounter[i] = 0;
							else divcounter[i] += 1;
							prevStep[i] = result[i];
						}
						for (i = 0; i < 3; i++)
							result[i] = lastResult[i] + result[i];

						if (divCount == 3) break;
					}
					curveFitResults[5] = trynum;
					for (i = 0; i < npoints; i++) {
						y[i] = result[0] * Math.Exp(result[1] * x[i]) + result[2];
					}
					Array.Copy(result, 0, curveFitResults, 1, 4);
					for (i = 0; i < 3; i++)
						curveFitResults[6 + i] = divcounter[i];

				} else if (fftMode == AcopConst.FFT_GAUSSIAN_FIT) { // gaussian
					// From ln y = p0·x² + p1·x + p2 with p0 < 0: width B = sqrt(-1/(2p0)), center
					// C = p1·B², amplitude A = exp(p2 + C²/(2B²)). For 5·exp(-(x-3)²/8), p0 =
					// -0.125 and p1 = 0.75, so B = 2, C = 3 and A = 5; an upward parabola gives
					// all zeros instead.
					if (result[0] >= 0) { //concavity upward
						A = 0;
						B = 0;
						C = 0;
					} else {
						B = Math.Sqrt((-1) / (2 * result[0]));
						C = result[1] * B * B;
						A = Math.Exp(result[2] + (C * C) / (2 * B * B));
					}
					result[0] = A;
					result[1] = C;
					result[2] = B;
					result[3] = 1;
					err = 0.001;

					mode = 1; //gaussian fit
					double Amax = 0;
					double Bmax = B;
					double Cmax = result[1];
					double XMIN = x[0];
					double XMAX = x[npoints - 1];

					//search for max value
					for (i = 0; i < npoints; i++) {
						if (y[i] > Amax) Amax = y[i];
					}
					// Seeds the offset with the mean of samples below 10 % of the peak, taken as
					// baseline.
					i = 0; j = 0; D = 0;
					for (i = 0; i < npoints; i++) {
						if (y[i] < Amax * 0.1) {
							D += y[i];
							j++;
						}
					}
					if (j > 0) result[3] = D / j;

					// When the peak disagrees with the log-fit amplitude, the seed is rebuilt from
					// the data: amplitude 3/4 of the peak, and center and half-width from the
					// first and last x above that level; crossings at x = 2 and x = 6 give center
					// 4 and width 2.
					if (Amax > 2 * A || Amax < A) // use simple way  to calc parameter.
					{
						result[0] = Amax * 3 / 4; //3/4 max to ave the baseline
						Amax = result[0];
						for (j = 0; j < npoints; j++) {
							if (y[j] > Amax) {
								XMIN = x[j];
								break;
							}
						}
						for (j = npoints - 1; j >= 0; j--) {
							if (y[j] > Amax) {
								XMAX = x[j];
								break;
							}
						}
						result[2] = (XMAX - XMIN) / 2;
						Bmax = result[2];
						result[1] = XMIN + (XMAX - XMIN) / 2;
						Cmax = result[1];
					}

					for (trynum = 0; trynum < maxTries; trynum++) {
						Array.Copy(result, 0, lastResult, 0, 20);
						gaussianNonLinearFit(x, y, npoints, mode, result);
						divCount = 0;
						for (i = 0; i < 4; i++) {
							if (Math.Abs(result[i]) < err) divCount++;
						}
						for (i = 0; i < 4; i++) {
							if (trynum == 0) {
								divcounter[i] = 0;
							} else if (Math.Abs(result[i]) > Math.Abs(prevStep[i])) divcounter[i] = 0;
							else divcounter[i] += 1;
							prevStep[i] = result[i];
						}
						for (i = 0; i < 4; i++)
							result[i] = lastResult[i] + result[i];

						//judge the fit devation
						if (divCount == 4) {
							// Converged: accepted only with nonnegative amplitude, width and
							// offset; otherwise those values are repaired and iteration continues
							// until the last try.
							if (result[0] >= 0 && result[2] >= 0 && result[3] >= 0) break;
							if (trynum >= (maxTries - 1)) break;
							if (result[0] < 0) result[0] = Amax;
							if (result[2] < 0) result[2] = -result[2];
							if (result[3] < 0) result[3] = -result[3];
						} else {
							// Not yet converged: values that drift out of bounds are reset to the
							// peak, the initial width or the initial center so the search stays
							// near the data.
							if (result[0] < (0.2 * Amax)) result[0] = Amax;
							if (result[2] < 0) result[2] = Bmax;
							if (result[3] < 0) result[3] = -result[3];
							if (result[1] < XMIN || result[1] > XMAX) result[1] = Cmax;
						}
					}
					A = result[0];
					C = result[1];
					B = result[2];

					curveFitResults[6] = trynum;
					// Fitted Gaussian written back over the raw samples.
					for (i = 0; i < npoints; i++) {
						y[i] = A * Math.Exp(-(x[i] - C) * (x[i] - C) / (2 * B * B)) + result[3];
					}
					Array.Copy(result, 0, curveFitResults, 1, 5);
					for (i = 0; i < 4; i++)
						curveFitResults[7 + i] = divcounter[i];

				} else if (fftMode == AcopConst.FFT_POLYNORM_QUADRTIC_FIT) //polynorm 2
				{
					for (i = 0; i < npoints; i++) {
						y[i] = (A * x[i] * x[i] + B * x[i] + result[2]);
					}
				} else if (fftMode == AcopConst.FFT_POLYNORM_CUBIC_FIT) //polynorm 3
				{
					for (i = 0; i < npoints; i++) {
						y[i] = (A * Math.Pow(x[i], 3) + B * Math.Pow(x[i], 2) + result[2] * x[i] + result[3]);
					}
				} else //polynorm 4
				{
					for (i = 0; i < npoints; i++) {
						y[i] = (A * Math.Pow(x[i], 4) + B * Math.Pow(x[i], 3) + result[2] * Math.Pow(x[i], 2)
								  + result[3] * x[i] + result[4]);
					}
				}
				// After any fit, the stored shifts are subtracted from y and x; the stored scales
				// are left applied.
				for (i = 0; i < npoints; i++) {
					if (Math.Abs(saveYShift) > AcopConst.zero_check) y[i] -= saveYShift;
					if (Math.Abs(saveXShift) > AcopConst.zero_check) x[i] -= saveXShift;
				}
			} else if (fftMode == AcopConst.FFT_DIFFER_STATISTIC ||
				  fftMode == AcopConst.FFT_INTEGRAL_STATISTIC) // differ statistical or integral statistical
			{
				// Statistic modes use x as ascending or descending bin edges and y as the values
				// to count.
				if (npoints < 2) return -1;
				int updown_flag = x[1] > x[0] ? 1 : 0;
				ret = 0;
				// Bins run only over the leading stretch where x keeps moving in the direction of
				// its first step by more than AcopConst.zero_check.
				for (i = 1; i < npoints; i++) {
					if ((updown_flag != 0 && (x[i] - x[i - 1] < AcopConst.zero_check)) ||
						 (updown_flag == 0 && (x[i - 1] - x[i] < AcopConst.zero_check))) break;
				}
				int dataSize = i;
				result = new double[dataSize];
				result[dataSize - 1] = 0;

				// Bin i-1 counts y values from x[i-1] up to, but not including, x[i] (mirrored for
				// falling edges); the last slot stays 0. Edges 0,1,2,3 with y 0.5,1.5,1.7,2.2 give
				// 1,2,1,0, and the integral mode makes 1,3,4,4.
				for (i = 1; i < dataSize; i++) {
					result[i - 1] = 0;
					for (j = 0; j < npoints; j++) {
						if (updown_flag != 0) {
							if ((y[j] >= x[i - 1]) && (y[j] < x[i])) result[i - 1] += 1;
						} else {
							if ((y[j] < x[i - 1]) && (y[j] >= x[i])) result[i - 1] += 1;
						}
					}
				}

				// This overwrites the field npoints, so every later loop covers only the bin
				// count.
				npoints = dataSize;
				for (i = 0; i < npoints; i++) {
					y[i] = result[i];
					if ((fftMode == AcopConst.FFT_INTEGRAL_STATISTIC) && (i != 0))
						y[i] += y[i - 1];
				}
			}

			return ret;
		}

		/// <summary>
		/// Disables indices start..stop-1, wrapping once past npoints, so stop may not reach
		/// 2*npoints; already disabled points are not counted again in disFlag.
		/// </summary>
		protected int disHisto(int start, int stop)
		{
			int i;
			for (i = start; i < stop; i++) {
				int index = i < npoints ? i : i - npoints;
				if (disable[index] == 0) {
					disFlag++;
					disable[index] = (char)1;
				}
			}
			return 0;
		}

		/*
		 *	Util functions
		 */
		protected internal static int getArrayLength(object inputArray)
		{
			int count;
			// Length of any supported primitive array or Color[]; null and other types, string[]
			// included, count as 0.
			if (inputArray == null) {
				count = 0;
			} else if (inputArray is double[]) {
				count = ((double[])inputArray).Length;
			} else if (inputArray is float[]) {
				count = ((float[])inputArray).Length;
			} else if (inputArray is int[]) {
				count = ((int[])inputArray).Length;
			} else if (inputArray is short[]) {
				count = ((short[])inputArray).Length;
			} else if (inputArray is byte[]) {
				count = ((byte[])inputArray).Length;
			} else if (inputArray is char[]) {
				count = ((char[])inputArray).Length;
			} else if (inputArray is Color[]) {
				count = ((Color[])inputArray).Length;
			} else {
				count = 0;
			}
			return count;
		}

		/// <summary>
		/// Copies between a typed array and a circular double buffer: loadToDoubleArray 1 reads
		/// inputArray into the buffer, any other value writes the buffer out. With start 8, length
		/// 12 and aryMaxNumber 10, input elements 0..3 map to buffer slots 8, 9, 0, 1. Returns
		/// length, or 0 for an unsupported type.
		/// </summary>
		protected internal static int copyArray(double[] doubleArray, object inputArray, int start, int length, int aryMaxNumber, int loadToDoubleArray)
		{
			// inputArray is different type of array
			//  doubleArray is the of double
			//  doubleArray[0..length-start-1] are loaded from and to inputArray[start..length-1]
			//  doubleArray is circular
			int i, j;
			if (inputArray is double[]) {
				for (i = start; i < length; i++) {
					j = i - start;
					// The slot index wraps only once, so length may not exceed twice aryMaxNumber.
					int k = i < aryMaxNumber ? i : i - aryMaxNumber;
					if (loadToDoubleArray == 1) {
						doubleArray[k] = ((double[])inputArray)[j];
					} else ((double[])inputArray)[j] = doubleArray[k];
				}
			} else if (inputArray is float[]) {
				for (i = start; i < length; i++) {
					j = i - start;
					int k = i < aryMaxNumber ? i : i - aryMaxNumber;
					if (loadToDoubleArray == 1) {
						doubleArray[k] = ((float[])inputArray)[j];
					} else ((float[])inputArray)[j] = (float)doubleArray[k];
				}
			} else if (inputArray is int[]) {
				for (i = start; i < length; i++) {
					j = i - start;
					int k = i < aryMaxNumber ? i : i - aryMaxNumber;
					if (loadToDoubleArray == 1) {
						doubleArray[k] = ((int[])inputArray)[j];
					} else ((int[])inputArray)[j] = (int)doubleArray[k];
				}
			} else if (inputArray is short[]) {
				for (i = start; i < length; i++) {
					j = i - start;
					int k = i < aryMaxNumber ? i : i - aryMaxNumber;
					if (loadToDoubleArray == 1) {
						doubleArray[k] = ((short[])inputArray)[j];
					} else ((short[])inputArray)[j] = (short)doubleArray[k];
				}
			} else if (inputArray is byte[]) {
				for (i = start; i < length; i++) {
					j = i - start;
					int k = i < aryMaxNumber ? i : i - aryMaxNumber;
					if (loadToDoubleArray == 1) {
						doubleArray[k] = ((byte[])inputArray)[j];
					} else ((byte[])inputArray)[j] = (byte)doubleArray[k];
				}
			} else if (inputArray is char[]) {
				for (i = start; i < length; i++) {
					j = i - start;
					int k = i < aryMaxNumber ? i : i - aryMaxNumber;
					if (loadToDoubleArray == 1) {
						doubleArray[k] = ((char[])inputArray)[j];
					} else ((char[])inputArray)[j] = (char)(ushort)doubleArray[k];
				}
			} else //not supported type or null pointer
			{
				length = 0;
			}
			return length;
		}

		protected static int copyCharArray(char[] charArray, object inputArray, int length)
		{
			// inputArray is different type of array
			//  charArray[0..length-1] are loaded from inputArray[0..length-1]
			int i;
			// Floating values are truncated through ushort before becoming flag characters; any
			// nonzero result counts as disabled.
			if (inputArray is double[]) {
				for (i = 0; i < length; i++) {
					charArray[i] = (char)(ushort)((double[])inputArray)[i];
				}
			} else if (inputArray is float[]) {
				for (i = 0; i < length; i++) {
					charArray[i] = (char)(ushort)((float[])inputArray)[i];
				}
			} else if (inputArray is int[]) {
				for (i = 0; i < length; i++) {
					charArray[i] = (char)((int[])inputArray)[i];
				}
			} else if (inputArray is short[]) {
				for (i = 0; i < length; i++) {
					charArray[i] = (char)((short[])inputArray)[i];
				}
			} else if (inputArray is byte[]) {
				for (i = 0; i < length; i++) {
					charArray[i] = (char)((byte[])inputArray)[i];
				}
			} else if (inputArray is char[]) {
				for (i = 0; i < length; i++) {
					charArray[i] = ((char[])inputArray)[i];
				}
			} else //not supported type or null pointer
			{
				length = 0;
			}
			return length;
		}

		protected internal void keephisto()
		{
			// Takes the owner's keep pen settings; halfWidth is refreshed every call, but the pen
			// and brush are rebuilt only when width, style or color changed.
			int updatePen = (penWidth != acop.keepWidth ||
				  penStyle != acop.keepStyle ||
				  penColor != acop.keepColor) ? 1 : 0;

			penWidth = acop.keepWidth;
			halfWidth = penWidth / 2;
			penStyle = acop.keepStyle;
			penColor = acop.keepColor;

			if (updatePen == 0) return;
			stroke = AcopConst.createStroke(penColor, penWidth, penStyle);
			ANNOTATION_STRING_BRUSH = new SolidBrush(penColor);
		}

		/// <summary>
		/// Copies buffered data out to caller arrays and returns the count of enabled points from
		/// StartIndex, or -7 for a zero count, -8 for a start past the buffer, -2 when both arrays
		/// are null, -9 when the first point is disabled.
		/// </summary>
		protected internal int getDrawnData(object Yarray, object Xarray, int Npoints, int StartIndex, int hDisplay)
		{
			int i;
			int count;

			count = Npoints;

			// A negative count means the whole buffer; the count is then cut so it ends at
			// npoints.
			if (count < 0) count = npoints;
			else if (count == 0) return -7;

			int startpos;

			startpos = StartIndex;

			// From here on count is the exclusive end index, not a length.
			if (startpos < 0) startpos = 0;
			else if (startpos >= npoints) return -8; //out of range

			if ((count + startpos) > npoints) count = npoints - startpos;
			count += startpos;

			if (Yarray == null && Xarray == null) return -2;

			// The copy stops at the first disabled point.
			if (disFlag != 0) {
				for (i = startpos; i < count; i++) {
					if (disable[i] != 0) break;
				}
				if (i != count) count = i;
				if (i == startpos) return -9;
			}
			// A destination shorter than the span limits only what is copied; the return value
			// still reports the full enabled span.
			if (Yarray != null) {
				i = getArrayLength(Yarray);
				if (i < (count - startpos)) i += startpos;
				else i = count;
				copyArray(y, Yarray, startpos, i, npoints, 0);
			}
			if (Xarray != null) {
				i = getArrayLength(Xarray);
				if (i < (count - startpos)) i += startpos;
				else i = count;
				// A string destination receives the stored labels, or the buffer index as text
				// when no labels were set.
				if (Xarray is string[]) {
					for (int j = startpos; j < count && j - startpos < ((string[])Xarray).Length; j++) {
						i = j - startpos;
						int k = j < npoints ? j : j - npoints;
						if (xlab != null)
							((string[])Xarray)[i] = xlab[k];
						else
							((string[])Xarray)[i] = k.ToString();
					}
				} else {
					copyArray(x, Xarray, startpos, i, npoints, 0);
				}
			}
			return count - startpos;
		}

		double[] getPlotableArray(object data)
		{
			// A double[] comes back as the same reference; other numeric arrays are converted into
			// a new double[], and anything else gives null.
			if (data is double[]) {
				return (double[])data;
			}
			else if (data is float[]) {
				int len = ((float[])data).Length;
				double[] ret = new double[len];
				for (int i = 0; i < len; i++) {
					ret[i] = ((float[])data)[i];
				}
				return ret;
			} else if (data is byte[]) {
				int len = ((byte[])data).Length;
				double[] ret = new double[len];
				for (int i = 0; i < len; i++) {
					ret[i] = ((byte[])data)[i];
				}
				return ret;
			} else if (data is short[]) {
				int len = ((short[])data).Length;
				double[] ret = new double[len];
				for (int i = 0; i < len; i++) {
					ret[i] = ((short[])data)[i];
				}
				return ret;
			} else if (data is int[]) {
				int len = ((int[])data).Length;
				double[] ret = new double[len];
				for (int i = 0; i < len; i++) {
					ret[i] = ((int[])data)[i];
				}
				return ret;
			} else if (data is long[]) {
				int len = ((long[])data).Length;
				double[] ret = new double[len];
				for (int i = 0; i < len; i++) {
					ret[i] = ((long[])data)[i];
				}
				return ret;
			} else {
				return null;
			}
		}


		/// <summary>
		/// Writes new samples into the buffer and updates the screen. Returns count - 1, the
		/// exclusive end minus one, which passes npoints - 1 when the write wrapped. Errors are -7
		/// when more points than the buffer holds, -8 for a start past the buffer, and
		/// getArrayLength - 1 (so -1) when the y input is null or unsupported.
		/// </summary>
		protected internal int updateScreen(bool AppendFlag, object Yarray, int Npoints, int StartIndex, object Xarray)
		{
			int i, j, l, m, n, count, startpos;
			double tmp;
			int dispflag;
			int scroll;
			int drawStart, drawStop;
			int xArrayChanged;
			bool savestate;
			double undermax;
			double smaller = 0;
			double bigger = 0;

			double[] dy = getPlotableArray(Yarray);
			double[] dx = getPlotableArray(Xarray);

			i = 0;
			scroll = 0;
			count = 0;
			dispflag = 0;
			xArrayChanged = 0;

			// A count below 1 means one point when appending, else the whole buffer.
			if (Npoints < 1)
				Npoints = AppendFlag ? 1 : npoints;
			else if (Npoints > npoints) // truncate
				return -7; //length of passed data are longer than the defined size of the buffer

			count = Npoints;
			startpos = StartIndex;
			if (startpos >= npoints)
				return -8; //out of range

			// A negative start appends at nextPos; an explicit start different from nextPos sets
			// scroll, which changes the span disabled as the leading-edge gap.
			if (startpos < 0)
				startpos = AppendFlag ? nextPos : 0;
			else if (startpos != nextPos) // wrap over
				scroll = 1;

			// Refused before anything changes, so the trace stays as it was.
			int copyableInput = getArrayLength(dy);
			if (copyableInput <= 0)
				return (copyableInput - 1);

			if (AppendFlag) {
				// truncate the end of the data
				//  to make room for the leading edge gap
				if (count + gaps > npoints) {
					// Keeps room for the gap: npoints 100, gaps 10 and 95 new points leave 90.
					count = npoints - gaps;
				}
			}

			if (AppendFlag) {
				if (moving == 0) // no scroll
				{
					// Shift mode overrun: with npoints 100, gaps 10, start 85 and 20 points, 85 +
					// 20 + 10 > 100, so slots 90..99 are disabled, the old points 15..84 move to
					// 0..69 and the new data goes to 70..89, with nextPos becoming 90.
					if ((startpos >= npoints) // out of range.  wrap over it
						 || ((startpos + count + gaps) > npoints)) // Data and the gap will wrap the data buffer
					{
						if (gaps != 0) disHisto(npoints - gaps, npoints);
						// circular buffer
						// wrap around overlap
						for (j = 0, l = startpos - (npoints - gaps - count); l < startpos; l++, j++) {
							// Marker values and, on a time axis, x values move with y so points
							// keep their pairing.
							y[j] = y[l];
							if (markerFlag != 0) {
								markery[j] = markery[l];
							}
							if (acop.sca[0].xtime == 1) {
								x[j] = x[l];
							}
						}

						// reset index;
						startpos = npoints - gaps - count;
						// After a shift every slot changed, so the whole buffer is redrawn.
						drawStart = 0;
						drawStop = npoints; //leave 0 to npoints for screen displaying
					} else {
						drawStart = startpos;
						drawStop = startpos + count;
					}
					nextPos = startpos + count;
				} else // scroll. 
				{
					// nextPos can equal npoints after a full load, so the sweep restarts at slot 0
					// and tmp remembers that.
					tmp = 0;
					if (startpos >= npoints) {
						startpos = 0;
						tmp = 1;
					}
					// Disables the gap ahead of the new data; when writing at nextPos with no more
					// points than the gap, the old gap already covers the first part, so only the
					// stretch past it is disabled.
					if (gaps != 0) {
						if (scroll != 0 || count > gaps)
							disHisto(startpos + count, startpos + count + gaps);
						else disHisto(startpos + gaps, startpos + count + gaps);
					}
					nextPos = startpos + count;
					drawStart = startpos;
					drawStop = (startpos + count) + gaps;
					// After a restart at 0 the marker moves off the last slot, so the repaint
					// starts there; drawStart then exceeds drawStop, and the range is split in two
					// later.
					if (edgeMode != 0 && tmp != 0) {
						drawStart = npoints - 1;
					}
				} // circular mode
				// count becomes the exclusive end index and may pass npoints; copyArray wraps it.
				count += startpos;
			} else {
				// NOT Append mode
				if (count + startpos > npoints)
					count = npoints - startpos;
				count += startpos;
				drawStart = startpos;
				drawStop = count;
			}

			// reset count if the copying buffer is going to be larger than it
			if (copyableInput < (count - startpos))
				count = startpos + copyableInput;

			// j stays 0 only when a non-append write spans the whole buffer; then existing disable
			// flags survive, otherwise each written disabled point is re-enabled below.
			if (!AppendFlag && (count - startpos) >= npoints) {
				j = 0;
			} else {
				j = 1;
			}

			// Raw samples are stored first and handed to acop.averagingScaling, and the stored
			// transforms follow in the same order as setHisto.
			copyArray(y, dy, startpos, count, npoints, 1);
			acop.averagingScaling(y, startpos, count, hisIndex);

			for (l = startpos; l < count; l++) {
				m = l < npoints ? l : l - npoints;
				// Shift then scale, so the result is (value + shift) * scale; settings within
				// AcopConst.zero_check of zero are skipped.
				if (Math.Abs(saveYShift) > AcopConst.zero_check)
					y[m] += saveYShift;
				if (Math.Abs(saveYScale) > AcopConst.zero_check)
					y[m] *= saveYScale;

				//============   take care of the data requalification   =============== vvv
				// replace the value if the data is in the new revived region
				if (disFlag != 0 && j != 0 && disable[m] != 0) {
					// Re-enabled polyline points clear their flags so the next mapping counts them
					// again in polycounter.
					disFlag--;
					disable[m] = (char)0;
					if (dismode == AcopConst.mode_polyline) {
						dispxOn[m] = 0;
						dispyOn[m] = 0;
					}
				}
				//============   take care of the data requalification   =============== ^^^
			}

			// Values within AcopConst.zero_check of zero are left as they are instead of being
			// inverted.
			if (saveInvert) {
				for (l = startpos; l < count; l++) {
					i = l < npoints ? l : l - npoints;
					if (Math.Abs(y[i]) > AcopConst.zero_check)
						y[i] = 1.0 / y[i];
				}
			}


			// Mode 1 maps any nonzero integer part to base plus height; mode 2 tests it against
			// the mask, and a zero mask means any nonzero value. Mask 4 with value 6 gives 6 & 4 =
			// 4, so the point goes high.
			if (saveBitDisplayMode != 0) {
				for (l = startpos; l < count; l++) {
					i = l < npoints ? l : l - npoints;
					if (saveBitDisplayMode == 1) {
						if ((int)y[i] != 0) y[i] = saveGanttBitDisplayBase + saveGanttBitDisplayHeight;
						else y[i] = saveGanttBitDisplayBase;
					} else if ((saveBitDisplayMask == 0 && (int)y[i] != 0) ||
						  (((int)y[i] & saveBitDisplayMask) != 0)) {
						y[i] = saveGanttBitDisplayBase + saveGanttBitDisplayHeight;
					} else {
						y[i] = saveGanttBitDisplayBase;
					}
				}
			}

			// The transform runs over the whole buffer in place, not only the written span.
			if (fFT > 0 && fFT <= AcopConst.FFT_RI_INVERSE) {
				double[] maxPerCut = new double[3];
				maxPerCut[1] = 0.5;
				maxPerCut[2] = 12;
				acopfft.fFT(npoints, y, y, maxPerCut, fFT);
			}

			// The newest written slot, wrapped into the buffer, gets the leading-edge marker.
			if (AppendFlag && edgeMode != 0) {
				tmp = count - 1;
				edgeIndex = (int)(tmp < npoints ? tmp : tmp - npoints);
			}

			// A shorter x input also limits how much of the y span is mapped and repainted below.
			l = getArrayLength(dx);
			if (l > 0) {
				if (l < (count - startpos)) // this is correct- see X array handling
					count = startpos + l;

				// After this loop i is the wrapped slot of the last written x, which the time-axis
				// check reads.
				copyArray(x, dx, startpos, count, npoints, 1);
				i = l;
				for (l = startpos; l < count; l++) {
					i = l < npoints ? l : l - npoints;

					if (Math.Abs(saveXShift) > AcopConst.zero_check)
						x[i] += saveXShift;
					if (Math.Abs(saveXScale) > AcopConst.zero_check)
						x[i] *= saveXScale;
				}

				// new if the X axis increasingly monotonically
				if (acop.sca[0].xtime == 1 &&
					 x[i] > acop.sca[0].max && x[i] > acop.sca[0].usermax) {
					// When not zoomed, or zoomed to the user range, the target right edge is the
					// newest x plus the gap in time units, truncated to an integer.
					if (!acop.isZoomedFlag ||
						 (Math.Abs(acop.sca[0].userSize - acop.sca[0].dispSize) < 0.0000001))
						xArrayChanged = (int)(x[i] + (gaps * AcopConst.timeScale[acop.sca[0].time_scale]));
				}
				// Marks that an x array came in, which allows detecting non-monotonic x during
				// mapping.
				dispflag = 1;
			}
			if (fFT > AcopConst.FFT_RI_INVERSE) {
				applyStatisticOrFit(fFT);
			}

			// While the frame has no pending draw and the owner is unlocked, this trace becomes
			// the owner's first-drawn trace.
			if (!acop.aFrame.drawFlag && acop.m_lock == 0)
				acop.m_histstart = hisIndex;
			
			displayON = 1;
			acop.aFrame.drawFlag = true;

			// Modes with per-point colors make this the owner's last tagged trace.
			if (dismode == AcopConst.mode_histogram ||
				  dismode == AcopConst.mode_histogram_rastoring ||
				  dismode == AcopConst.mode_dots ||
				  dismode == AcopConst.mode_rectangle ||
				  dismode == AcopConst.mode_circle ||
				  dismode == AcopConst.mode_annotation) {
				tagHist = 1;
				acop.lastTagHisto = hisIndex;
			}

			acop.lastDisp = hisIndex;

			// Full redraw when the time axis must move, when the changed span covers the whole
			// buffer, or for textbox and later modes; otherwise only the changed strip is
			// repainted.
			if (xArrayChanged > 1 ||
				 (drawStop - drawStart) >= npoints || dismode >= AcopConst.mode_textbox) {
				if (xArrayChanged > 1) {
					// Shifts both ends of the x display by the same amount so the newest point
					// lands at the target right edge.
					tmp = xArrayChanged - acop.sca[0].usermax;
					acop.sca[0].setDispscale(acop.sca[0].min + tmp, acop.sca[0].max + tmp);
					acop.sca[0].usermin += tmp;
					acop.sca[0].usermax = xArrayChanged;

					if (acop.sca[1].log != 0) {
						acop.sca[1].setDispscale(Math.Pow(10, acop.sca[1].min), Math.Pow(10, acop.sca[1].max));
					}
					// bestScale is turned off around scaleToGrid and the redraw request and
					// restored afterwards.
					savestate = acop.sca[0].bestScale;
					acop.sca[0].bestScale = false;
					acop.sca[0].scaleToGrid();
					if (acop.m_marker == 2)
						acop.setmarkerflag(2);
					acop.rescaleFlag = 1;
					acop.rescaleTextFlag = AcopConst.NEW_ZOOM_WINDOW;
					acop.prepareDraw();
					acop.sca[0].bestScale = savestate;
				} else {
					// wrap
					if (acop.wrapAround == true && acop.sca[0].log == 0)
						setwrapindex();

					// A marker mode of 2 is re-applied through setmarkerflag before the full
					// redraw, as in the time-axis branch.
					if (acop.m_marker == 2)
						acop.setmarkerflag(2);
					// prepare redraw
					acop.histIndex = hisIndex;
					acop.prepareDraw();
				}
			} else {
				// Repaint of the changed strip only, computing pixels just for that span and its
				// neighbors.
				int[] startIndex = new int[2];
				int[] stopIndex = new int[2];
				int indexNumber;
				int in_dispflag;
				int xmax, tmpMax;
				int xmax1 = 0;
				int prevXOn = 0;
				int prevYOn = 0;
				double curX = 0;
				double curY, selected;
				double prevX = 0;
				double prevY = 0;
				double firstSmaller = 0;
				double firstBigger = 0;
				double firstCurX = 0;
				int firstXmax1 = 0;

				startIndex[0] = drawStart;
				// A wrapped span becomes two ranges: npoints 100, drawStart 95 and drawStop 105
				// give [95,100) and [0,5).
				if (drawStop > npoints || drawStop < drawStart) {
					indexNumber = 2;
					stopIndex[0] = npoints;
					startIndex[1] = 0;
					stopIndex[1] = drawStop > npoints ? drawStop - npoints : drawStop;
				} else {
					indexNumber = 1;
					stopIndex[0] = drawStop;
				}

				//calculate position in screen
				for (n = 0; n < indexNumber; n++) {
					// undermax tracks the furthest x already on screen: smallest when x falls,
					// largest otherwise.
					undermax = (xaryFlag == 1 ? -1.7e+308 : 1.7e+308);
					in_dispflag = 0;
					smaller = 1.7e+308;
					bigger = -1.7e+308;

					// One point before and one after each range are also mapped, so segments
					// joining the new data to its neighbors are recomputed and repainted.
					for (i = startIndex[n] == 0 ? 0 : startIndex[n] - 1; i < (stopIndex[n] == npoints ? stopIndex[n] : stopIndex[n] + 1); i++) {
						if (acop.sca[1].log != 0)
							curY = Math.Log(AcopConst.log_check(y[i])) / Math.Log(10.0);
						else
							curY = y[i];

						// Same mapping as mapScreen: x min 0, span 10, dxwidth 500 and xleft 40
						// put x = 2.5 at pixel 165; y is measured down from the top of histRect.
						curX = correctWrapPosition(i);
						ix[i] = ((int)((curX - (acop.sca[0].min)) / (acop.sca[0].dispSize) * (acop.aFrame.dxwidth) + (acop.aFrame.xleft) + 0.01));
						iy[i] = (int)((acop.aFrame.histRect.Height) - (curY - (acop.sca[1].min)) * (acop.aFrame.histRect.Height) / acop.sca[1].dispSize);

						// The preceding neighbor only seeds undermax when it is shown.
						if (i < startIndex[n]) {
							if (disable[i] == 0 && (dismode == AcopConst.mode_barline ? dispxOn[i] : dispOn[i]) != 0) {
								undermax = curX;
								in_dispflag = 1;
							}
						} else if (i < stopIndex[n]) {
							bool belowXMin = curX < acop.sca[0].min;
							bool aboveXMax = curX > acop.sca[0].max;
							bool belowYMin = curY < acop.sca[1].min;
							bool aboveYMax = curY > acop.sca[1].max;

							if (dismode != AcopConst.mode_polyline) {
								if (dismode == AcopConst.mode_barline) {
									dispxOn[i] = (belowXMin || aboveXMax) ? 0 : 1;
									dispyOn[i] = (belowYMin || aboveYMax) ? 0 : 1;

									// A barline step whose ends lie out of range on opposite sides
									// still crosses the window, so its point is forced visible.
									if (i != (startIndex[n] == 0 ? 0 : startIndex[n] - 1)) {
										if (((dispxOn[i] == 0) && (prevXOn == 0) && ((belowXMin && prevX > acop.sca[0].max) || ((prevX < acop.sca[0].min) && aboveXMax)) && (prevYOn != 0)) ||
											 ((dispyOn[i] == 0) && (prevYOn == 0) && ((belowYMin && prevY > acop.sca[1].max) || ((prevY < acop.sca[1].min) && aboveYMax)) && (dispxOn[i] != 0))) {
											dispxOn[i] = 1;
											dispyOn[i] = 1;
										}
									}
									prevXOn = dispxOn[i];
									prevYOn = dispyOn[i];
									prevX = curX;
									prevY = curY;
									dispOn[i] = dispxOn[i] * dispyOn[i];
								} else if (dismode == AcopConst.mode_dots ||
									  dismode == AcopConst.mode_rectangle ||
									  dismode == AcopConst.mode_circle ||
									  dismode == AcopConst.mode_annotation) {
									dispOn[i] = (belowXMin || aboveXMax || belowYMin || aboveYMax) ? 0 : 1;
								} else dispOn[i] = (belowXMin || aboveXMax) ? 0 : 1; //mode histogram or mode polyline
								if (disable[i] != 0) dispOn[i] = 0;
								// Off-scale histogram bars are clamped 20 pixels beyond the plot
								// so they still reach the edge.
								if (dismode == AcopConst.mode_histogram || dismode == AcopConst.mode_histogram_rastoring) {
									if (iy[i] < 0) iy[i] = -20;
									else if (iy[i] > acop.aFrame.histRect.Height) iy[i] = acop.aFrame.histRect.Height + 20;
								}
							} else // polyline mode
							{
								// Polyline points count as shown unless disabled; the side bits
								// decide later whether a segment can be skipped, and polycounter
								// changes only when a point enters or leaves the window.
								dispOn[i] = (disable[i] == 0) ? 1 : 0;
								if (dispOn[i] != 0) {
									dispxOn[i] = 0;
									if (belowXMin) dispxOn[i] |= 1;
									if (aboveXMax) dispxOn[i] |= 2;
									if (belowYMin) dispxOn[i] |= 4;
									if (aboveYMax) dispxOn[i] |= 8;

									if (dispxOn[i] == 0) {
										if (dispyOn[i] == 0) {
											dispyOn[i] = 1;
											polycounter++;
										}
									} else if (dispyOn[i] != 0) {
										dispyOn[i] = 0;
										polycounter--;
									}
								}
							}

							if (marker_ary_cpy != 0 && markerFlag != 0) loadMarker(i);

							// a non monotonic X array is drawn as a whole range
							if (dispflag != 0 && xaryFlag <= 1 && in_dispflag == 1) {
								// Once x moves backward against the furthest x shown, xaryFlag
								// becomes 2 and the strip is later taken from min and max x
								// instead.
								if (xaryFlag == 1) {
									if (undermax < curX) xaryFlag = 2;
								} else if (undermax > curX) xaryFlag = 2;
							}
							// At the first new point the left edge of the strip is the nearer of
							// the previous furthest x and this x.
							if (i == startIndex[n] && xaryFlag <= 1) {
								if (in_dispflag == 1) {
									if (xaryFlag == 1) {
										selected = undermax > curX ? undermax : curX;
										if (undermax > curX) undermax = curX;
									} else {
										selected = undermax < curX ? undermax : curX;
										if (undermax < curX) undermax = curX;
									}
								} else {
									undermax = curX;
									in_dispflag = 1;
									selected = curX;
								}
								// xmax1 is that left edge in pixels; the right edge comes from
								// curX after the loop.
								xmax1 = (int)((selected - (acop.sca[0].min)) / (acop.sca[0].dispSize) * (acop.aFrame.dxwidth) + (acop.aFrame.xleft) + 0.01);
							}
							// Shown points extend the furthest x.
							if ((dismode == AcopConst.mode_barline ? dispxOn[i] : dispOn[i]) != 0) {
								if (xaryFlag == 1) {
									if (undermax > curX) undermax = curX;
								} else if (undermax < curX) undermax = curX;
							}
						} else if (disable[i] == 0) {
							// For the trailing neighbor, an x beyond the furthest shown x is
							// pulled back to it.
							if ((dismode == AcopConst.mode_barline ? dispxOn[i] : dispOn[i]) != 0) {
								if (xaryFlag <= 1) {
									if (xaryFlag == 1 ? undermax < curX : undermax > curX)
										curX = undermax;
								}
								if (dispflag != 0 && xaryFlag <= 1 && in_dispflag == 1) {
									if (xaryFlag == 1) {
										if (undermax < curX) xaryFlag = 2;
									} else if (undermax > curX) xaryFlag = 2;
								}
							}
						}

						// Visible x extent, used instead of the edges when x is non-monotonic.
						if (disable[i] == 0 && (dismode == AcopConst.mode_barline ? dispxOn[i] : dispOn[i]) != 0) {
							if (curX < smaller) smaller = curX;
							if (curX > bigger) bigger = curX;
						}
					}
					// The first range's results are saved because the second range overwrites
					// them.
					if (indexNumber == 2 && n == 0) {
						firstSmaller = smaller;
						firstBigger = bigger;
						firstCurX = curX;
						firstXmax1 = xmax1;
					}
				}

				// Polyline runs are rebuilt over the whole buffer after the flags change.
				if (dismode == AcopConst.mode_polyline) {
					makePolyArray();
				}
				if (marker_ary_cpy != 0 && markerFlag != 0) marker_ary_cpy = 0;

				// Ranges are repainted last first, restoring the saved first-range values for it.
				for (n = (indexNumber - 1); n >= 0; n--) {
					if (indexNumber == 2 && n == 0) {
						smaller = firstSmaller;
						bigger = firstBigger;
						curX = firstCurX;
						xmax1 = firstXmax1;
					}
					// For ordered x the strip right edge is the last mapped x; otherwise both
					// edges come from the visible min and max.
					if (xaryFlag <= 1) xmax = (int)((curX - (acop.sca[0].min)) / (acop.sca[0].dispSize) * (acop.aFrame.dxwidth) + (acop.aFrame.xleft) + 0.01);
					else {
						xmax1 = (int)((smaller - (acop.sca[0].min)) / (acop.sca[0].dispSize) * (acop.aFrame.dxwidth) + (acop.aFrame.xleft) + 0.01);
						xmax = (int)((bigger - (acop.sca[0].min)) / (acop.sca[0].dispSize) * (acop.aFrame.dxwidth) + (acop.aFrame.xleft) + 0.01);
					}

					// Repaints only when an edge lies within the plot width; for falling x the
					// edges are swapped so xmax1 is on the left.
					if ((xmax1 >= 0 && xmax1 <= acop.aFrame.histRect.Width) || (xmax >= 0 && xmax <= acop.aFrame.histRect.Width)) {
						if (xaryFlag == 1) {
							//display max first
							tmpMax = xmax1;
							xmax1 = xmax;
							xmax = tmpMax;
						}
						// A leading-edge marker wider than 2 pixels widens the strip by (edgePixel
						// + 1) times the plot width on each side.
						tmp = edgeMode != 0 && edgePixel > 2 ? (edgePixel + 1) * acop.aFrame.histRect.Width : 0;
						// An ordered strip becomes one rectangle clipped to the plot and padded by
						// the pen width; otherwise it becomes two rectangles, from xmax1 to the
						// right edge and from the left edge to xmax.
						if (xmax1 <= xmax) {
							if (xmax1 < 0) xmax1 = 0;
							if (xmax > acop.aFrame.histRect.Width)
								xmax = acop.aFrame.histRect.Width;
							else xmax += (penWidth);
							acop.tagRect.X = xmax1 - (int)tmp + acop.aFrame.histRect.X;
							acop.tagRect.Width = xmax + (int)tmp - xmax1 + (int)tmp;
							acop.repaintTagging();
						} else {
							if (xmax1 < acop.aFrame.histRect.Width) {
								acop.tagRect.X = xmax1 - (int)tmp + acop.aFrame.histRect.X;
								acop.tagRect.Width = acop.aFrame.histRect.Width - (xmax1 - (int)tmp);
								acop.repaintTagging();
							}
							if (xmax > 0) {
								if (xmax < acop.aFrame.histRect.Width) xmax += (penWidth);
								acop.tagRect.X = acop.aFrame.histRect.X;
								acop.tagRect.Width = xmax;
								acop.repaintTagging();
							}
						}
					}
				}
			}
			// count is the exclusive end index, possibly past npoints.
			return count - 1;
		}

		/// <summary>
		/// Loads a complete trace and returns 0, or -1 when the buffer would be too small or an
		/// axis has an empty user range. String data only stores text lines; numeric data is sized,
		/// copied, labeled, masked, transformed and optionally fitted, and the settings used are
		/// saved for updateScreen.
		/// </summary>
		protected internal int setHisto(object ydata, object xdata, object dis, string[] xlabel, int arraySize, int maxNumber, Color c)
		{
			int arraySizeData, arraySizeX, arraySizeDis;

			int arrayForCopy, max, i;
			int falling = 0;
			int turns = 0;

			// Text input replaces the line list and sets npoints to the line count; numeric
			// buffers are not touched.
			if (ydata is string[]) {
				arraySizeData = ((string[])ydata).Length;
				str = new string[arraySizeData];
				for (i = 0; i < arraySizeData; i++) {
					str[i] = ((string[])ydata)[i];
				}
				npoints = arraySizeData;
				return 0;
			} else if (ydata is string) {
				// A single string is split into lines at each newline character.
				str = ((string)ydata).Split(new char[] { '\n' });
				npoints = str.Length;
				return 0;
			} else {
				str = null;
			}

			// Numeric input is normalised to double arrays first; unsupported types leave them
			// null.
			double[] dy = getPlotableArray(ydata);
			double[] dx = getPlotableArray(xdata);

			if (ydata == null) npoints = 0;

			// A positive arraySize can only shorten the copied data; maxNumber can only enlarge
			// the buffer.
			arraySizeData = getArrayLength(dy); //array size
			if ((arraySize > 0) && (arraySize < arraySizeData))
				arraySizeData = arraySize;
			arraySizeX = getArrayLength(dx); //array size
			arraySizeDis = getArrayLength(dis); //array size
			arrayForCopy = arraySizeData; //copy what is available
			// 50 samples with maxNumber 200 make a 200-point buffer with arrpoints 50, slots
			// 50..199 disabled and nextPos 50.
			if (maxNumber > arraySizeData) arraySizeData = maxNumber; //prepair the buffer
			// Modes below histogram need at least two points; the others need one.
			if (arraySizeData <= (acop.globalDisplayMode < AcopConst.mode_histogram ? 1 : 0))
				return -1;

			// Rejected before any buffer is allocated or filled.
			for (i = 0; i < 2; i++) {
				if ((acop.sca[i].usermax <= acop.sca[i].usermin) &&
					 (acop.sca[i].bestScale == false) && (acop.sca[i].log == 0))
					return -1;
			}

			if (arraySizeData > AcopConst.max_points)
				arraySizeData = AcopConst.max_points;

			// Existing arrays are reused when large enough; reallocation also resets display,
			// marker, wrap and disable state and copies the owner's error window and axis flags.
			if (y == null || (y.Length < arraySizeData)) {
				displayON = 0;
				markerFlag = 0;
				marker_ary_cpy = 0;
				lockFlag = 0;
				// If the owner still points at the old tag array, that link is dropped so a fresh
				// default buffer is published below.
				if (acop.pTagColorArray == m_tagColorArray) acop.pTagColorArray = null;
				iy = new int[arraySizeData];
				ix = new int[arraySizeData];
				imy = new int[arraySizeData];
				y = new double[arraySizeData];
				x = new double[arraySizeData];
				markery = new double[arraySizeData];
				dispOn = new int[arraySizeData];
				dispxOn = new int[arraySizeData];
				dispyOn = new int[arraySizeData];
				disable = new char[arraySizeData];
				dispindex = new int[arraySizeData];
				dispnumber = new int[arraySizeData];
				m_tagColorArray = new Color[arraySizeData];
				wrapindex = 0;
				wraphigh = 0;
				disFlag = 0;
				originxmin = -1.7e+308;
				originxmax = 1.7e+308;
				initTagBuffer = 0;
				errWindowEnable = acop.errWindowOn;
				yScaleEnable = acop.ScaleEnable;
				yReferenceEnable = acop.ReferenceEnable;
				err_xmin = acop.e_xmin;
				err_xmax = acop.e_xmax;
				err_ymin = acop.e_ymin;
				err_ymax = acop.e_ymax;
				edgeIndex = 0;
			}
			// Each load unbinds the secondary y axis, so mapScreen uses sca[1] until it is bound
			// again.
			bindSecondaryY = false;
			arrpoints = arrayForCopy;
			npoints = arraySizeData; //maximum possible data size
			if (arraySizeX > arraySizeData) arraySizeX = arraySizeData;
			if (arraySizeDis > arraySizeData) arraySizeDis = arraySizeData;
			errorColor = acop.m_errorColor;

			polycounter = 0;
			// More than 5000 points force a one-pixel draw width unless the owner forces the
			// width.
			if ((npoints > 5000) && (acop.drawWidth > 1) && (acop.forceWidth == false))
				acop.drawWidth = 1;

			// The pen and brush are rebuilt only when width, style or color changed.
			if (stroke == null || (penWidth != acop.drawWidth ||
				  penStyle != acop.drawStyle ||
				  penColor != c)) {
				penWidth = acop.drawWidth;
				penStyle = acop.drawStyle;
				penColor = c;
				ANNOTATION_STRING_BRUSH = new SolidBrush(penColor);
				stroke = AcopConst.createStroke(c, penWidth, penStyle);
			}
			halfWidth = acop.drawWidth / 2;
			xaryFlag = 0;

			//	leading edge
			gaps = acop._LeadingEdgeGapSize;
			// A gap covering the whole buffer is dropped.
			if (gaps >= npoints) gaps = 0;
			moving = acop._LeadingEdgeMotion;
			edgeMode = acop._LeadingEdgeMode;
			edgeExtentX = acop.LeadingEdgeXExtent;
			edgeExtentY = acop.LeadingEdgeYExtent;
			// -1 makes the marker size be recomputed from the current scale at the next paint.
			edgePercentX = -1;
			edgePercentY = -1;
			// The edge pen is rebuilt only when width, style or color differ from the last load.
			if (edgeStroke == null ||
				  ((edgeWidth != acop._LeadingEdgeWidth) ||
				  (edgeStyle != acop._LeadingEdgeStyle) ||
				  (edgeColor != acop._LeadingEdgeColor))) {
				edgeStroke = AcopConst.createStroke(acop._LeadingEdgeColor, acop._LeadingEdgeWidth,
														 acop._LeadingEdgeStyle);
			}
			edgePixel = acop._LeadingEdgeWidth; //used only if trailing
			edgeWidth = acop._LeadingEdgeWidth;
			edgeStyle = acop._LeadingEdgeStyle;
			edgeColor = acop._LeadingEdgeColor;

			//	marker
			if (mStroke == null ||
				 (markerWidth != acop.m_markerWidth ||
				 markerStyle != acop.m_markerStyle ||
				  markerColor != acop.m_markerColor)) {
				mStroke = AcopConst.createStroke(acop.m_markerColor, acop.m_markerWidth,
													acop.m_markerStyle);
			}
			// Marker settings are copied every load; percent values reset to -1 for lazy
			// recomputation.
			markerMode = acop.m_markerMode;
			markerStyle = acop.m_markerStyle;
			markerWidth = acop.m_markerWidth;
			markerColor = acop.m_markerColor;
			markerExtentX = acop.m_markerXExtent;
			markerExtentY = acop.m_markerYExtent;
			markerPercentX = -1;
			markerPercentY = -1;

			// Tag colors for tagged modes. Without an owner buffer, every point gets the pen
			// color. On first setup, or when the previous mode was untagged, owner colors are
			// merged, with entries equal to acop.TagBackColor becoming this pen color. If only the
			// pen color changed, entries in the old pen color are recolored.
			if (acop.globalDisplayMode == AcopConst.mode_histogram ||
				  acop.globalDisplayMode == AcopConst.mode_histogram_rastoring ||
				  acop.globalDisplayMode == AcopConst.mode_dots ||
				  acop.globalDisplayMode == AcopConst.mode_rectangle ||
				  acop.globalDisplayMode == AcopConst.mode_circle ||
				  acop.globalDisplayMode == AcopConst.mode_annotation) {
				if (acop.pTagColorArray == null) // set default buffer
				{
					acop.nElement = arraySizeData;
					for (i = 0; i < arraySizeData; i++)
						m_tagColorArray[i] = penColor;
					acop.pTagColorArray = m_tagColorArray;
					acop.TagBackColor = penColor;
				} else if (initTagBuffer == 0 ||
					 (dismode != AcopConst.mode_histogram
					 && dismode != AcopConst.mode_histogram_rastoring
					 && dismode != AcopConst.mode_dots
					 && dismode != AcopConst.mode_rectangle
					 && dismode != AcopConst.mode_circle
					 && dismode != AcopConst.mode_annotation)) {
					for (i = 0; i < arraySizeData; i++) {
						if (i < acop.nElement) {
							m_tagColorArray[i] = acop.TagBackColor == acop.pTagColorArray[i]
								  ? penColor : acop.pTagColorArray[i];
						} else
							m_tagColorArray[i] = penColor;
					}
					acop.pTagColorArray = m_tagColorArray;
					acop.TagBackColor = penColor;
					acop.nElement = arraySizeData;
				} else if (vorColor != penColor) {
					for (i = 0; i < arraySizeData; i++) {
						if (m_tagColorArray[i] == vorColor)
							m_tagColorArray[i] = penColor;
					}
					acop.pTagColorArray = m_tagColorArray;
					acop.TagBackColor = penColor;
					acop.nElement = arraySizeData;
				}
				initTagBuffer = 1;
				tagHist = 1;
				tagColor = acop.m_tagColor;
				vorColor = penColor;
				acop.lastTagHisto = hisIndex;
			} else {
				tagHist = 0;
			}

			if (xlabel == null) {
				xlabON = 0;
			} else {
				xlabON = 1;
				xlabLength = xlabel.Length;
				// The label array is reallocated only when its length differs from the buffer;
				// labels beyond the buffer are ignored, while xlabLength keeps the given count.
				if (xlab == null || (xlab.Length != arraySizeData))
					xlab = new string[arraySizeData];
				for (i = 0; i < xlabel.Length; i++) {
					if (i >= arraySizeData) break;
					xlab[i] = xlabel[i];
				}
			}
			// Only supplied samples are copied, but the whole buffer goes to averagingScaling.
			max = arrpoints < npoints ? arrpoints : npoints;
			copyArray(y, dy, 0, max, max, 1);
			acop.averagingScaling(y, 0, npoints, hisIndex);

			if (arraySizeX != 0)
				copyArray(x, dx, 0, arraySizeX, arraySizeX, 1);
			// Missing x values are the index without an x array, or repeat the last given x
			// otherwise.
			for (i = arraySizeX; i < max; i++) {
				if (dx == null) x[i] = i;
				else x[i] = x[arraySizeX - 1];
			}

			disFlag = 0;
			// Without a mask every slot is enabled; a shorter mask disables the rest, and every
			// nonzero flag is counted in disFlag.
			if (arraySizeDis != 0) copyCharArray(disable, dis, arraySizeDis);
			for (i = 0; i < max; i++) {
				if (dis == null) disable[i] = (char)0;
				else if (i < arraySizeDis) {
					if (disable[i] != 0) disFlag++;
				} else {
					disable[i] = (char)1;
					disFlag++;
				}
			}

			// Unsupplied slots repeat the last sample, or y 0 when none was given, and are
			// disabled.
			if (arrpoints < npoints) {
				for (i = arrpoints; i < arraySizeData; i++) {
					if (arrpoints > 0) {
						y[i] = y[arrpoints - 1];
						x[i] = x[arrpoints - 1];
					} else y[i] = 0;
					disable[i] = (char)1;
					disFlag++;
				}
			}

			// The bit display mode follows acop.displayMode: 2 for mode_barline_bit, 1 for
			// mode_barline_ganttplot, 0 otherwise.
			if (acop.displayMode == AcopConst.mode_barline_bit) {
				saveBitDisplayMode = 2;
			} else if (acop.displayMode == AcopConst.mode_barline_ganttplot) {
				saveBitDisplayMode = 1;
			} else {
				saveBitDisplayMode = 0;
			}

			// Same transform order as updateScreen: (x + shift) * scale, (y + shift) * scale, then
			// inversion, then bit mapping.
			for (i = 0; i < arraySizeData; i++) {
				if (i >= npoints) break;
				if (Math.Abs(acop._XShift) > AcopConst.zero_check)
					x[i] += acop._XShift;
				if (Math.Abs(acop._XScale) > AcopConst.zero_check)
					x[i] *= acop._XScale;

				if (Math.Abs(acop._YShift) > AcopConst.zero_check)
					y[i] += acop._YShift;
				if (Math.Abs(acop._YScale) > AcopConst.zero_check)
					y[i] *= acop._YScale;

				if (acop.invert && (Math.Abs(y[i]) > AcopConst.zero_check)) {
					y[i] = 1.0 / y[i];
				}

				if ((acop.displayMode == AcopConst.mode_barline_bit) ||
					 (acop.displayMode == AcopConst.mode_barline_ganttplot)) {
					if (saveBitDisplayMode != 0) {
						if (saveBitDisplayMode == 1) {
							if ((int)y[i] != 0) y[i] = acop.ganttBitDisplayBase + acop.ganttBitDisplayHeight;
							else y[i] = acop.ganttBitDisplayBase;
						} else {
							if ((acop.bitDisplayMask == 0 && (int)y[i] != 0) ||
								 (((int)y[i] & acop.bitDisplayMask) != 0)) {
								y[i] = acop.ganttBitDisplayBase + acop.ganttBitDisplayHeight;
							} else {
								y[i] = acop.ganttBitDisplayBase;
							}
						}
					}
				}

				// Counts direction changes in x: 1,2,3,2,1 falls after a rise, so turns is bumped
				// to 2 (non-monotonic); 3,2,1 falls from the first step, so turns stays 1
				// (falling).
				if ((dx != null) && i > 0) {
					if (falling == 0) {
						if (x[i] < x[i - 1]) {
							turns++;
							if ((i != 1) && (turns == 1)) turns++;
							falling = 1;
						}
					} else {
						if (x[i] > x[i - 1]) {
							turns++;
							falling = 0;
						}
					}
				}
			}
			// These saved values let updateScreen transform appended data exactly like this load.
			saveXShift = acop._XShift;
			saveXScale = acop._XScale;
			saveYShift = acop._YShift;
			saveYScale = acop._YScale;
			saveInvert = acop.invert;

			saveGanttBitDisplayBase = acop.ganttBitDisplayBase;
			saveGanttBitDisplayHeight = acop.ganttBitDisplayHeight;
			saveBitDisplayMask = acop.bitDisplayMask;

			// Without an x array the order comes from the sign of the x shift, not from any x
			// values.
			if (dx == null)
				xaryFlag = (acop._XShift < 0) ? 1 : 0;
			else
				xaryFlag = turns;

			// The transform or fit acts on the freshly loaded buffer before anything is drawn.
			fFT = acop.FFT;
			if ((fFT > 0) && (fFT <= AcopConst.FFT_RI_INVERSE)) {
				if (acopfft == null) acopfft = new AcopFFT();
				double[] maxPerCut = new double[3];
				maxPerCut[1] = 0.5;
				maxPerCut[2] = 12;
				acopfft.fFT(npoints, y, y, maxPerCut, fFT);

			} else if (fFT > AcopConst.FFT_RI_INVERSE) {
				applyStatisticOrFit(fFT);
			}

			// Appending continues after the supplied samples when exactly the unsupplied slots are
			// disabled, as in the 50-of-200 example; with everything enabled it starts at npoints,
			// and with all disabled at 0.
			nextPos = disFlag < npoints ? npoints : 0;
			if (arrpoints < npoints && disFlag == (npoints - arrpoints))
				nextPos = arrpoints;
			return 0;
		}

		private Color selTagErrPen(Graphics g, int i, Color lastColor)
		{
			// The error window takes priority over tag colors; the pen color is the fallback.
			if (errWindowEnable) {
				if (x[i] < err_xmin || x[i] > err_xmax ||
					  y[i] < err_ymin || y[i] > err_ymax) {
					return errorColor;
				}
			}
			if (tagHist != 0 && acop.m_tagging) {
				return m_tagColorArray[i];
			}
			return penColor;
		}

		/// <summary>
		/// Sizes point marks. Dots and point marks use the pen width scaled by dotsScale, so width
		/// 3 gives 3 * 140 / 100 = 4 and widths above 7 use 105 %; plain dots without marks use 1.
		/// Rectangles and circles convert half of xext and yext to pixels, and a zero result falls
		/// back to the pen width.
		/// </summary>
		protected	internal void setExtent()
		{
			if (dismode == AcopConst.mode_rectangle ||
				  dismode == AcopConst.mode_circle ||
				  dismode == AcopConst.mode_dots ||
				  disDots != 0) {
				if ((dismode == AcopConst.mode_dots) || disDots !=0 || dismode == AcopConst.mode_annotation) {
					if (disDots != 0) {
						if (penWidth > 7) {
							xextent = penWidth * 105 / 100;
							yextent = penWidth * 105 / 100;
						} else {
							xextent = penWidth * (dotsScale[penWidth]) / 100;
							yextent = penWidth * (dotsScale[penWidth]) / 100;
						}
					} else {
						xextent = 1;
						yextent = 1;
					}
				} else {
					// Pixels per user unit along the axis: xext 2, dxwidth 500 and span 10 give
					// 500 * 1 / 10 = 50; on a log axis the linear span comes from 10 to the powers
					// of min and max.
					xextent = (short)(acop.aFrame.dxwidth * Math.Abs(xext / 2) /
							  (acop.sca[0].log != 0 ? Math.Pow(10, acop.sca[0].max) - Math.Pow(10, acop.sca[0].min) : acop.sca[0].dispSize));
					yextent = (short)(acop.aFrame.histRect.Height * Math.Abs(yext / 2) /
							  (acop.sca[1].log != 0 ? Math.Pow(10, acop.sca[1].max) - Math.Pow(10, acop.sca[1].min) : acop.sca[1].dispSize));
				}
				if (xextent == 0) xextent = penWidth;
				if (yextent == 0) yextent = penWidth;
			}
		}

		private void loadMarker(int i)
		{
			// 1 takes a snapshot of the current value; otherwise the stored marker value is
			// remapped through the current y scale.
			if (marker_ary_cpy == 1) 
			{
				markery[i] = y[i];
				imy[i] = iy[i];
			} 
			else 
			{
				double temp = acop.sca[1].log != 0 ? Math.Log(AcopConst.log_check(markery[i]))/Math.Log(10.0) : markery[i];
				imy[i] = (int)((acop.aFrame.histRect.Height)-
								((temp-(acop.sca[1].min))*(acop.aFrame.histRect.Height)/(acop.sca[1].dispSize)));
				// Clamped like histogram bars, 20 pixels beyond the plot.
				if(imy[i] < 0) imy[i] = -20;
				else if(imy[i] > acop.aFrame.histRect.Height) imy[i] = acop.aFrame.histRect.Height+20;
			}
		}

		/// <summary>
		/// Axis position of a point: log10 of x on a log axis, else x, shifted by one wrap span
		/// (wrapxmax - wrapxmin) when it lies on the far side of the wrap boundary. With span 100,
		/// wraphigh 5 and rising x, points 0..4 move up by 100.
		/// </summary>
		private	double correctWrapPosition(int i)
		{
			double a = acop.sca[0].log != 0
						 ? Math.Log(AcopConst.log_check(x[i])) / Math.Log(10.0)
						 : x[i];
			if (!acop.wrapAround || wraphigh == 0 || acop.sca[0].log != 0) return a;

			if (wraphigh < 0) {
				if (i >= -(wraphigh + 1)) {
					if (xaryFlag == 1) a += acop.wrapxmax - acop.wrapxmin;
					else a -= acop.wrapxmax - acop.wrapxmin;
				}
			} else if (i < wraphigh) {
				if (xaryFlag == 1) a -= acop.wrapxmax - acop.wrapxmin;
				else a += acop.wrapxmax - acop.wrapxmin;
			}
			return a;
		}

		/// <summary>
		/// Recomputes pixels and visibility flags. A negative index walks every point once in
		/// display order from wrapindex and resets polycounter; otherwise the loop runs a single
		/// iteration. Textbox mode instead builds the text shown in acop.textArea.
		/// </summary>
		protected internal void mapScreen(int index)
		{
			double a, b;
			int i, start, stop, n;
			bool belowXMin, aboveXMax, belowYMin, aboveYMax;
			int prevXOn = 0;
			int prevYOn = 0;
			double prevX = 0;
			double prevY = 0;
			string textStr;
			string headStr = "";
			// A bound secondary y axis uses sca[2] for y.
			n = bindSecondaryY ? 2 : 1;

			if (index < 0) {
				start = 0;
				stop = npoints;
				polycounter = 0;
			} else {
				start = index;
				stop = index + 1;
			}
			int distTransPos = wrapindex;
			for (i = start; i < stop; i++) {
				if (distTransPos >= npoints) distTransPos = 0;
				// Text lines come from str when string data was loaded, else from x and y with
				// three decimals.
				if (dismode == AcopConst.mode_textbox) {
					if (str != null) {
						if (distTransPos >= str.Length) return;
						if (acop.appendLineIndexInTextMode)
							textStr = "(" + hisIndex.ToString() + "," + distTransPos.ToString() + ")  " + str[distTransPos];
						else
							textStr = str[distTransPos];
					} else {
						if (acop.appendLineIndexInTextMode)
							textStr = "(" + hisIndex.ToString() + "," + distTransPos.ToString() + ")  " + x[distTransPos] + "    " + string.Format("{0:0.###}", y[distTransPos]);
						else
							textStr = x[distTransPos] + "    " + string.Format("{0:0.###}", y[distTransPos]);
					}
					if (disable != null && distTransPos < disable.Length && disable[distTransPos] != 0) textStr += " [disabled]";
					headStr = headStr + textStr + "\n";
				} else {
					if (acop.sca[n].log != 0)
						b = Math.Log(AcopConst.log_check(y[distTransPos])) / Math.Log(10.0);
					else
						b = y[distTransPos];

					a = correctWrapPosition(distTransPos);
					ix[distTransPos] = ((int)((a - (acop.sca[0].min)) / (acop.sca[0].dispSize) * (acop.aFrame.dxwidth) + (acop.aFrame.xleft) + 0.01));
					iy[distTransPos] = (int)((acop.aFrame.histRect.Height) - (b - (acop.sca[n].min)) * (acop.aFrame.histRect.Height) / (acop.sca[n].dispSize));
					belowXMin = a < acop.sca[0].min;
					aboveXMax = a > acop.sca[0].max;
					belowYMin = b < acop.sca[n].min;
					aboveYMax = b > acop.sca[n].max;
					// Far off-screen x pixels are clamped to four plot widths on either side.
					if (ix[distTransPos] < (-acop.aFrame.histRect.Width * 4)) ix[distTransPos] = -acop.aFrame.histRect.Width * 4;
					else if (ix[distTransPos] > (acop.aFrame.histRect.Width * 4)) ix[distTransPos] = acop.aFrame.histRect.Width * 4;
					if (dismode != AcopConst.mode_polyline) {
						if (dismode == AcopConst.mode_barline) {
							dispxOn[distTransPos] = (belowXMin || aboveXMax) ? 0 : 1;
							dispyOn[distTransPos] = (belowYMin || aboveYMax) ? 0 : 1;

							// The crossing check skips the first point in display order, which has
							// no predecessor.
							if (((wrapindex == npoints && distTransPos != 0) || (wrapindex != npoints && distTransPos != wrapindex))) {
								if (((dispxOn[distTransPos] == 0) && (prevXOn == 0) && ((belowXMin && prevX > acop.sca[0].max) || ((prevX < acop.sca[0].min) && aboveXMax)) && (prevYOn != 0)) ||
									 ((dispyOn[distTransPos] == 0) && (prevYOn == 0) && ((belowYMin && prevY > acop.sca[n].max) || ((prevY < acop.sca[n].min) && aboveYMax)) && (dispxOn[distTransPos] != 0))) {
									dispxOn[distTransPos] = 1;
									dispyOn[distTransPos] = 1;
								}
							}
							prevXOn = dispxOn[distTransPos];
							prevYOn = dispyOn[distTransPos];
							prevX = a;
							prevY = b;
							dispOn[distTransPos] = dispxOn[distTransPos] * dispyOn[distTransPos];
						} else if (dismode == AcopConst.mode_dots ||
							 dismode == AcopConst.mode_rectangle ||
							 dismode == AcopConst.mode_circle ||
							 dismode == AcopConst.mode_annotation) {
							dispOn[distTransPos] = (belowXMin || aboveXMax || belowYMin || aboveYMax) ? 0 : 1;
						} else dispOn[distTransPos] = (belowXMin || aboveXMax) ? 0 : 1; //mode histogram or mode polyline
						if (disable[distTransPos] != 0) dispOn[distTransPos] = 0;
						if (dismode == AcopConst.mode_histogram || dismode == AcopConst.mode_histogram_rastoring) {
							if (iy[distTransPos] < 0) iy[distTransPos] = -20;
							else if (iy[distTransPos] > acop.aFrame.histRect.Height) iy[distTransPos] = acop.aFrame.histRect.Height + 20;
						}
					} else // polyline mode
					{
						dispOn[distTransPos] = (disable[distTransPos]==0) ? 1 : 0;
						if (dispOn[distTransPos] != 0) {
							dispxOn[distTransPos] = 0;
							dispyOn[distTransPos] = 0;
							if (belowXMin) dispxOn[distTransPos] |= 1;
							if (aboveXMax) dispxOn[distTransPos] |= 2;
							if (belowYMin) dispxOn[distTransPos] |= 4;
							if (aboveYMax) dispxOn[distTransPos] |= 8;

							if (dispxOn[distTransPos] == 0) {
								// In a full pass every inside point is counted afresh because
								// polycounter was reset to 0.
								if (dispyOn[distTransPos] == 0 || index < 0) {
									dispyOn[distTransPos] = 1;
									polycounter++;
								}
							} else if (index >= 0 && dispyOn[distTransPos] != 0) {
								dispyOn[distTransPos] = 0;
								polycounter--;
							}
						}
					}

					if (marker_ary_cpy != 0 && markerFlag != 0) loadMarker(distTransPos);
				}
				++distTransPos;
			}
			// The assembled text replaces acop.textArea.Text.
			if (dismode == AcopConst.mode_textbox) acop.textArea.Text = headStr;
			if (dismode == AcopConst.mode_polyline) {
				makePolyArray();
			}
			if (marker_ary_cpy != 0 && markerFlag != 0) marker_ary_cpy = 0;
			// The Gantt base pixel is recomputed with the same y scale.
			if (saveBitDisplayMode > 0) mapedBase = (int)((acop.aFrame.histRect.Height) -
						  (saveGanttBitDisplayBase - (acop.sca[n].min)) * (acop.aFrame.histRect.Height) /
						  (acop.sca[n].dispSize));
		}

		/// <summary>
		/// Maps a pixel x to the nearest buffer index by walking in display order, switching to the
		/// next point at the midpoint between neighbors. With ix 10, 20, 30, pixel 24 is left of
		/// the midpoint 25 and gives index 1, while 26 gives 2. Returns 0 before buffers exist or
		/// in textbox mode.
		/// </summary>
		protected int getIndex(int x)
		{
			int count, xe, dist;
			Boolean inRange = false;
			if (ix == null) return 0; //empty
			if (dismode == AcopConst.mode_textbox) return 0;

			xe = wrapindex;
			for (count = 0; count < npoints; count++, xe++) {
				if (xe >= npoints) xe = 0;
				// A pixel before the first displayed point returns that point; otherwise the pen
				// width serves as its tolerance.
				if (xe == wrapindex) {
					if (xaryFlag == 1) {
						if (x >= ix[xe]) {
							inRange = true;
							break;
						}
					} else if (x < ix[xe]) {
						inRange = true;
						break;
					}
					dist = penWidth;
				} else {
					// Half the distance to the previous slot, wrapping to npoints - 1 at slot 0.
					dist = xe != 0 ? xe - 1 : npoints - 1;
					dist = (ix[xe] - ix[dist]) / 2;
				}
				if (xaryFlag == 1) {
					if (x >= (ix[xe] + dist)) {
						break;
					}
				} else if (x < (ix[xe] - dist)) {
					break;
				}
			}

			if (inRange) return xe;
			// The walk stops one past the match, so one is taken off, mirrored for falling x.
			if (xaryFlag == 1) xe = (xe == npoints ? xe - 1 : xe);
			else {
				if (wrapindex != 0 && xe == 0) xe = npoints;
				xe = (xe == 0 ? 0 : xe - 1);
			}
			return xe;
		}

		/// <summary>
		/// Converts user x to a pixel with the same formula as mapScreen, then uses getIndex; y is
		/// not used.
		/// </summary>
		protected internal int getHistoIndex(double x, double y)
		{
			int nx;
			double fx;
			fx = acop.sca[0].log != 0 ? Math.Log(AcopConst.log_check(x)) / Math.Log(10.0) : x;
			nx = (int)((fx - (acop.sca[0].min)) * (acop.aFrame.dxwidth) / (acop.sca[0].dispSize) + (acop.aFrame.xleft));
			return getIndex(nx);
		}

		protected internal int getMousePosition(Point point, double[] userPoint)
		{
			// Point is a value type, so only the local copy becomes relative to the plot.
			point.X -= acop.aFrame.histRect.X;
			point.Y -= acop.aFrame.histRect.Y;
			userPoint[0] = acop.sca[0].dispSize * (point.X - (acop.aFrame.xleft)) /
													 (acop.aFrame.dxwidth) + (acop.sca[0].min);
			userPoint[1] = acop.sca[1].dispSize * ((acop.aFrame.histRect.Height) - point.Y) /
														 (acop.aFrame.histRect.Height) + (acop.sca[1].min);
			if (acop.sca[0].log != 0) userPoint[0] = Math.Pow(10, userPoint[0]);
			if (acop.sca[1].log != 0) userPoint[1] = Math.Pow(10, userPoint[1]);
			return getIndex(point.X);
		}

		/// <summary>
		/// Largest value over the buffer, skipping disabled points when any exist; with none
		/// enabled the result stays at -1.7e+308, which getMaxWindow treats as no data.
		/// </summary>
		protected internal double maxOf(double[] arr)
		{
			int i;
			double max = -1.7e+308;
			if (disFlag == 0) {
				for (i = 0; i < npoints; i++)
					if (arr[i] > max)
						max = arr[i];
			} else {
				for (i = 0; i < npoints; i++)
					if (disable[i] == 0 && arr[i] > max)
						max = arr[i];
			}
			return max;
		}

		/// <summary>
		/// Smallest value, with the same skipping; with none enabled it stays at 1.7e+308.
		/// </summary>
		protected internal double minOf(double[] arr)
		{
			int i;
			double min = 1.7e+308;
			if (disFlag == 0) {
				for (i = 0; i < npoints; i++)
					if (arr[i] < min)
						min = arr[i];
			} else {
				for (i = 0; i < npoints; i++)
					if (disable[i] == 0 && arr[i] < min)
						min = arr[i];
			}
			return min;
		}

		/// <summary>
		/// Finds the padded x range of the data and, when it changed and this is the owner's
		/// first-drawn trace, stores it as the owner's wrap bounds.
		/// </summary>
		protected internal void getMaxWindow()
		{
			int forceReset = 0;
			double gapDist;
			double newXMax, newXMin;
			// A single point gets a range of ±1 around it.
			if (npoints < 2) {
				newXMax = x[0] + 1;
				newXMin = x[0] - 1;
			} else {
				newXMax = maxOf(x);
				newXMin = minOf(x);
				// no data
				if (Math.Abs(newXMax + 1.7e+308) < AcopConst.zero_check && 
					 Math.Abs(originxmin + 1.7e+308) < AcopConst.zero_check && 
					 Math.Abs(originxmax - 1.7e+308) < AcopConst.zero_check) {
					// No enabled data and no previous range: a two-unit range is centered at half
					// the display span plus one.
					forceReset = 1;
					newXMax = acop.sca[0].dispSize / 2 + 1;
					newXMin = newXMax - 2;
				}
				// Pads each end by half the average spacing: x from 0 to 9 over 10 points gives a
				// spacing of 0.5 and a range of -0.5 to 9.5.
				gapDist = (newXMax - newXMin) / 2 / (npoints - 1);
				if (gapDist < AcopConst.zero_check) gapDist = 1;
				newXMax += gapDist;
				newXMin -= gapDist;
			}
			if ((Math.Abs(newXMax - originxmax) > AcopConst.zero_check) ||
				 (Math.Abs(newXMin - originxmin) > AcopConst.zero_check) || forceReset != 0) {
				originxmax = newXMax;
				originxmin = newXMin;
				if (hisIndex == acop.m_histstart) {
					acop.wrapxmin = originxmin;
					acop.wrapxmax = originxmax;
				}
			}
			// On a log x axis the wrap split is recomputed from the range found above.
			if (acop.sca[0].log != 0) setwrapindex();
		}

		/// <summary>
		/// Finds where the buffer splits when the view has scrolled past the stored wrap bounds,
		/// and encodes it in wrapindex and wraphigh for correctWrapPosition and the display-order
		/// walks.
		/// </summary>
		protected internal void setwrapindex()
		{
			int a, indModify;
			double tmp;
			// The view lying below the wrap bounds picks one search and the view above picks the
			// other, swapped for falling x; overlapping or equal views leave no split.
			if (acop.sca[0].min < acop.wrapxmin && acop.sca[0].max < acop.wrapxmax) {
				//scrolled
				indModify = (xaryFlag == 1 ? 2 : 1);
			} else if (acop.sca[0].max > acop.wrapxmax &&
				   acop.sca[0].min > acop.wrapxmin) {
				indModify = (xaryFlag == 1 ? 1 : 2);
			} else indModify = 0;
			// Both are cleared first, so no scroll means no wrap shift.
			wrapindex = 0;
			wraphigh = 0;
			if (indModify > 0) {
				int finalfind = -1;
				for (a = 0; a < npoints; a++) {
					tmp = x[a];
					// Search 1 stops at the first x lying beyond both the view and the shifted
					// bound; that index starts display order, and wraphigh = -(wrapindex + 1)
					// shifts it and all later points.
					if (indModify == 1) {
						if (xaryFlag == 1) {
							if ((tmp > (acop.wrapxmin + (acop.sca[0].max - acop.wrapxmax))) ||
								 (tmp > acop.sca[0].min)) continue;
						} else {
							if ((tmp < (acop.wrapxmax - (acop.wrapxmin - acop.sca[0].min))) ||
								 (tmp < acop.sca[0].max)) continue;
						}
						break;
					} else {
						// Search 2 remembers the last x still short of both the view and the
						// shifted bound, stopping once x reaches the view; wraphigh is set just
						// past it so earlier points are shifted.
						if (xaryFlag == 1) {
							if ((tmp >= (acop.wrapxmax - (acop.wrapxmin - acop.sca[0].min))) &&
								 (tmp > acop.sca[0].max))
								finalfind = a;
							if (tmp <= acop.sca[0].max) break;
						} else {
							if ((tmp <= (acop.wrapxmin + (acop.sca[0].max - acop.wrapxmax))) &&
								 (tmp < acop.sca[0].min))
								finalfind = a;
							if (tmp >= acop.sca[0].min) break;
						}
					}
				}
				// Without a match the split stays at 0.
				wrapindex = a == npoints ? 0 : a;
				if (indModify == 1) {
					if (a != npoints) wraphigh = -(wrapindex + 1);
				} else {
					if (finalfind != -1) {
						wraphigh = finalfind;
						if (finalfind < (npoints - 1) && a != npoints)
							wraphigh = a == (finalfind + 1) ? finalfind : finalfind + 1;
						wraphigh++;
					}
				}
			}
		}

		/// <summary>
		/// Splits the polyline into runs of consecutive shown points in dispindex and dispnumber,
		/// ending with -1. dispOn 1,1,0,1,1,1 with no wrap gives runs (0,2) and (3,3).
		/// </summary>
		private void makePolyArray()
		{
			int i, start;
			int pnumber = 0;
			// Nothing disabled and no active wrap: a single run covers the whole buffer.
			if ((disFlag == 0) && (acop.wrapAround == false || acop.sca[0].log != 0)) {
				start = 0;
				dispindex[start] = 0;
				dispnumber[start] = npoints;
				dispindex[start + 1] = -1;
				return;
			}
			start = 0;
			dispindex[start] = -1;
			int show = wrapindex;
			for (i = 0; i < npoints && start < npoints; i++, show++) {
				if (show >= npoints) show = 0;
				if (dispOn[show] != 0) {
					// In wrap mode the walk stops at the region between wraphigh and wrapindex.
					if (wrapindex != 0 && wraphigh > 0 &&
						 show >= wraphigh && show < wrapindex)
						break;
					if (dispindex[start] == -1)
						dispindex[start] = show;
					pnumber++;
					// A run is closed at the last slot when wrapped, because drawPoly needs
					// contiguous indices and cannot continue from npoints - 1 to 0.
					if (wrapindex != 0 && show == (npoints - 1)) {
						dispnumber[start] = pnumber;
						pnumber = 0;
						dispindex[++start] = -1;
					}
				} else {
					// A hidden point closes any open run.
					if (dispindex[start] != -1) {
						dispnumber[start] = pnumber;
						pnumber = 0;
						dispindex[++start] = -1;
					}
				}
			}
			if (dispindex[start] != -1) {
				dispnumber[start] = pnumber;
				dispindex[++start] = -1;
			}
		}

		/// <summary>
		/// Draws a connected line through ix and iy from pstart to pend - 1; callers pass at least
		/// two points.
		/// </summary>
		private void drawPoly(Graphics g, Pen pen, int pstart, int pend)
		{
			Point[] points = new Point[pend - pstart];
			int i, j;
			for (i = 0, j = pstart; i < (pend - pstart); i++, j++) {
				points[i].X = ix[j];
				points[i].Y = iy[j];
			}
			g.DrawLines(pen, points);
		}

		/// <summary>
		/// Paints the trace from the mapped pixel arrays in the current display mode, then the
		/// leading-edge marker and the markers; mapScreen or updateScreen must have filled the
		/// arrays first.
		/// </summary>
		protected internal void drawhist(Graphics g)
		{
			int i, j, k, l;
			int polyStart;
			Color tagPen;
			Color oldPen = penColor;
			// Per-point colors are needed only with an error window or active tagging.
			Boolean perPointColor = errWindowEnable || (tagHist != 0 && acop.m_tagging);
			Pen tagStroke = stroke;
			SolidBrush tagBrush = new SolidBrush(oldPen);
			// Nothing is painted while the owner is hidden or before data has been written.
			if (acop.Visible == false) return;
			if (displayON == 0) return; // no data?

			if (dismode == AcopConst.mode_textbox) {
				acop.textArea.Visible = true;
				return;
			}

			acop.textArea.Visible = false;

			// Each run is drawn in pieces, leaving out segments whose ends lie beyond the same
			// side of the window and so cannot cross it.
			if (dismode == AcopConst.mode_polyline) {
				for (i = 0; i < npoints; i++) {
					k = dispindex[i];
					if (k == -1) break;
					polyStart = k;
					for (j = 1; j < dispnumber[i]; j++) {
						// Both ends share an out-of-range side, so the piece collected so far is
						// drawn and collection restarts at the next crossing segment.
						if ((dispxOn[k + j] & dispxOn[k + j - 1]) != 0) {
							if (polyStart != -1 && ((k + j - 1) > polyStart)) {
								drawPoly(g, stroke, polyStart, k + j);
								if (disDots != 0) {
									for (l = polyStart; l < (k + j - 1); l++) {
										if (dispyOn[l] != 0) {
											if (disDots == 2) {
												g.DrawLine(stroke,
													  ix[l] - xextent,
													  iy[l] - yextent,
													  ix[l] + xextent,
													  iy[l] + yextent);
												g.DrawLine(stroke,
													  ix[l] - xextent,
													  iy[l] + yextent,
													  ix[l] + xextent,
													  iy[l] - yextent);
											} else if (disDots != 0) {
												g.FillRectangle(ANNOTATION_STRING_BRUSH,
													  ix[l] - xextent,
													  iy[l] - yextent,
													  xextent * 2,
													  yextent * 2);
											}
										}
									}
									// The loop leaves l at the piece's last point, which is marked
									// separately.
									if (dispyOn[l + 1] != 0) {
										if (disDots == 2) {
											g.DrawLine(stroke,
												  ix[l + 1] - xextent,
												  iy[l + 1] - yextent,
												  ix[l + 1] + xextent,
												  iy[l + 1] + yextent);
											g.DrawLine(stroke,
												  ix[l + 1] - xextent,
												  iy[l + 1] + yextent,
												  ix[l + 1] + xextent,
												  iy[l + 1] - yextent);
										} else if (disDots != 0) {
											g.FillRectangle(ANNOTATION_STRING_BRUSH,
												  ix[l + 1] - xextent,
												  iy[l + 1] - yextent,
												  xextent * 2,
												  yextent * 2);
										}
									}
								}
							}
							polyStart = -1;
						} else if (polyStart == -1) polyStart = k + j - 1;
					}
					// The piece still open when the run ends is drawn the same way.
					if (polyStart != -1 && ((k + j - 1) > polyStart)) {
						drawPoly(g, stroke, polyStart, k + j);
						if (disDots != 0) {
							for (l = polyStart; l < (k + j - 1); l++) {
								if (dispyOn[l] != 0) {
									if (disDots == 2) {
										g.DrawLine(stroke,
											  ix[l] - xextent,
											  iy[l] - yextent,
											  ix[l] + xextent,
											  iy[l] + yextent);
										g.DrawLine(stroke,
											  ix[l] - xextent,
											  iy[l] + yextent,
											  ix[l] + xextent,
											  iy[l] - yextent);
									} else if (disDots != 0) {
										g.FillRectangle(ANNOTATION_STRING_BRUSH,
											  ix[l] - xextent,
											  iy[l] - yextent,
											  xextent * 2,
											  yextent * 2);
									}
								}
							}
							if (dispyOn[l] != 0) {
								if (disDots == 2) {
									g.DrawLine(stroke,
										  ix[l] - xextent,
										  iy[l] - yextent,
										  ix[l] + xextent,
										  iy[l] + yextent);
									g.DrawLine(stroke,
										  ix[l] - xextent,
										  iy[l] + yextent,
										  ix[l] + xextent,
										  iy[l] - yextent);
								} else if (disDots != 0) {
									g.FillRectangle(ANNOTATION_STRING_BRUSH,
										  ix[l] - xextent,
										  iy[l] - yextent,
										  xextent * 2,
										  yextent * 2);
								}
							}
						}
					}
				}
				// In wrap mode the last and first slots are joined when both are shown, not beyond
				// the same side and ordered in x, so the line crosses the wrap boundary.
				if (acop.wrapAround && (wrapindex != 0) && acop.sca[0].log == 0) {
					i = npoints - 1;
					if (dispOn[0] != 0 && dispOn[i] != 0 && (dispxOn[0] & dispxOn[i]) == 0) {
						Boolean connectEnds = false;
						if (xaryFlag == 1) {
							if (ix[0] <= ix[i]) connectEnds = true;
						} else if (ix[0] >= ix[i]) connectEnds = true;
						if (connectEnds) {
							g.DrawLine(stroke,
								  ix[0], iy[0],
								  ix[i], iy[i]);
						}
					}
				}
			} else if (dismode == AcopConst.mode_barline) {
				// Walks neighbor pairs in display order from wrapindex; a step is drawn only when
				// both ends are enabled.
				i = wrapindex;
				for (j = 0; j < npoints - 1; i++, j++) {
					if (i >= npoints) i = 0;
					l = i + 1;
					if (l >= npoints) l = 0;
					if (disable[l] == 0 && disable[i] == 0) {
						// Midpoint step: horizontal at the first value to halfway, riser, then
						// horizontal at the second value.
						if (disBarHisto != 0) {
							k = ix[i] + (ix[l] - ix[i]) / 2;
							if (barlineColorFilled == 0) {
								g.DrawLine(stroke, ix[i], iy[i], k, iy[i]);
								g.DrawLine(stroke, k, iy[i], k, iy[l]);
								g.DrawLine(stroke, k, iy[l], ix[l], iy[l]);
							} else if (barlineColorFilled < 0) {
								g.FillRectangle(ANNOTATION_STRING_BRUSH,
									  ix[i], iy[i],
									  k - ix[i], acop.aFrame.histRect.Height - iy[i]);
								g.FillRectangle(ANNOTATION_STRING_BRUSH,
									  k, iy[l],
									  ix[l] - k, acop.aFrame.histRect.Height - iy[l]);
							} else {
								g.FillRectangle(ANNOTATION_STRING_BRUSH,
									  ix[i], 0,
									  k - ix[i], iy[i]);
								g.FillRectangle(ANNOTATION_STRING_BRUSH,
									  k, 0,
									  ix[l] - k, iy[l]);
							}
						} else {
							// Bit mode draws a plain step; Gantt mode fills a bar down to the
							// Gantt base only while the value is above it.
							if (saveBitDisplayMode == 2) {
								g.DrawLine(stroke, ix[i], iy[i], ix[l], iy[i]);
								g.DrawLine(stroke, ix[l], iy[i], ix[l], iy[l]);
							} else if (saveBitDisplayMode == 1) {
								if (y[i] > (saveGanttBitDisplayBase + 0.001)) {
									g.FillRectangle(ANNOTATION_STRING_BRUSH,
										  ix[i],
										  iy[i],
										  ix[l] - ix[i],
										  mapedBase - iy[i]);
								}
							} else {
								if (barlineColorFilled == 0) {
									g.DrawLine(stroke, ix[i], iy[i], ix[l], iy[i]);
									g.DrawLine(stroke, ix[l], iy[i], ix[l], iy[l]);
								} else if (barlineColorFilled < 0) {
									g.FillRectangle(ANNOTATION_STRING_BRUSH,
										  ix[i],
										  iy[i],
										  ix[l] - ix[i],
										  acop.aFrame.histRect.Height - iy[i]);
								} else {
									g.FillRectangle(ANNOTATION_STRING_BRUSH,
										  ix[i],
										  0,
										  ix[l] - ix[i],
										  iy[i]);
								}

							}
						}
						// With point marks enabled, the end point of each enabled step also gets a
						// filled square.
						if (disDots != 0) g.FillRectangle(ANNOTATION_STRING_BRUSH,
											ix[l] - xextent,
											iy[l] - yextent,
											xextent * 2,
											yextent * 2);
					}
				}
			} else if (dismode == AcopConst.mode_histogram || dismode == AcopConst.mode_histogram_rastoring) {
				// Vertical bars from the owner's zero line to each shown point.
				for (i = 0; i < npoints; i++) {
					if (dispOn[i] != 0) {
						// The pen changes only when the color differs from the previous point, and
						// tmpPen is rebuilt only for a color that is neither the pen color nor the
						// cached one.
						if (perPointColor) {
							tagPen = selTagErrPen(g, i, oldPen);
							if (tagPen != oldPen) {
								if (tagPen != penColor)
									if (tagPen != tmpColor) {
										tmpPen = AcopConst.createStroke(tagPen, penWidth, penStyle);
										tmpColor = tagPen;
									}
								oldPen = tagPen;
								tagStroke = (oldPen != penColor ? tmpPen : stroke);
								tagBrush = new SolidBrush(oldPen);
							}
						}
						if (iy[i] != acop.yzero) {
							g.DrawLine(tagStroke, ix[i], acop.yzero, ix[i], iy[i]);
							if (disDots != 0) {
								g.FillRectangle(tagBrush,
											ix[i] - xextent,
											iy[i] - yextent,
											xextent * 2,
											yextent * 2);
							}
						} else {
							// A value on the zero line would give a zero-length bar, so a small
							// square marks it instead.
							g.DrawRectangle(tagStroke, ix[i] - 1, iy[i] - 1, 2, 2);
						}
					}
				}
			} else if (dismode == AcopConst.mode_dots) {
				for (i = 0; i < npoints; i++)
					if (dispOn[i] != 0) {
						if (perPointColor) {
							tagPen = selTagErrPen(g, i, oldPen);
							if (tagPen != oldPen) {
								if (tagPen != penColor)
									if (tagPen != tmpColor) {
										tmpPen = AcopConst.createStroke(tagPen, penWidth, penStyle);
										tmpColor = tagPen;
									}
								oldPen = tagPen;
								tagStroke = (oldPen != penColor ? tmpPen : stroke);
								tagBrush = new SolidBrush(oldPen);
							}
						}
						// Filled squares one pixel wider than twice the half-size, so a half-size
						// of 0 still paints one pixel.
						g.FillRectangle(tagBrush,
							  ix[i] - xextent,
							  iy[i] - yextent,
							  xextent * 2 + 1,
							  yextent * 2 + 1);
					}
			} else if (dismode == AcopConst.mode_annotation) {
				// Annotation marks are drawn for every buffer slot, shown or not, at a fixed
				// height near the top.
				for (i = 0; i < npoints; i++) {
					g.FillRectangle(ANNOTATION_BRUSH,
						  ix[i] - 4,
						  1,
						  15,
						  15);
					g.DrawString(ANNOTATION_TEXT,
						  ANNOTATION_FONT,
						  ANNOTATION_STRING_BRUSH,
						  ix[i], 13);
				}
			} else if (dismode == AcopConst.mode_status) {
				// Status marks center an "X" on each point at the height of acop.histRoundRect.
				int strLen1 = (int)(g.MeasureString("X", ANNOTATION_FONT).Width) / 2;
				for (i = 0; i < npoints; i++) {
					{
						if (perPointColor) {
							tagPen = selTagErrPen(g, i, oldPen);
							if (tagPen != oldPen) {
								oldPen = tagPen;
							}
						}
						g.DrawString("X",
							  ANNOTATION_FONT,
							  ANNOTATION_STRING_BRUSH,
							  ix[i] - strLen1, acop.histRoundRect.Height);
					}
				}
			} else if (dismode == AcopConst.mode_rectangle) {
				for (i = 0; i < npoints; i++)
					if (dispOn[i] != 0) {
						if (perPointColor) {
							tagPen = selTagErrPen(g, i, oldPen);
							if (tagPen != oldPen) {
								if (tagPen != penColor)
									if (tagPen != tmpColor) {
										tmpPen = AcopConst.createStroke(tagPen, penWidth, penStyle);
										tmpColor = tagPen;
									}
								oldPen = tagPen;
								tagStroke = (oldPen != penColor ? tmpPen : stroke);
								tagBrush = new SolidBrush(oldPen);
							}
						}
						if (colorfilled) {
							g.FillRectangle(tagBrush,
								  ix[i] - xextent,
								  iy[i] - yextent,
								  xextent * 2,
								  yextent * 2);
						} else {
							g.DrawRectangle(tagStroke,
								  ix[i] - xextent,
								  iy[i] - yextent,
								  xextent * 2,
								  yextent * 2);
						}
					}
			} else if (dismode == AcopConst.mode_circle) {
				for (i = 0; i < npoints; i++)
					if (dispOn[i] != 0) {
						if (perPointColor) {
							tagPen = selTagErrPen(g, i, oldPen);
							if (tagPen != oldPen) {
								if (tagPen != penColor)
									if (tagPen != tmpColor) {
										tmpPen = AcopConst.createStroke(tagPen, penWidth, penStyle);
										tmpColor = tagPen;
									}
								oldPen = tagPen;
								tagStroke = (oldPen != penColor ? tmpPen : stroke);
								tagBrush = new SolidBrush(oldPen);
							}
						}
						g.DrawEllipse(tagStroke,
							  ix[i] - xextent,
							  iy[i] - yextent,
							  xextent * 2,
							  yextent * 2);
					}
			} else {
				// Any other mode shows the text area instead of a plot.
				acop.textArea.Visible = true;
			}
			if (edgeMode != 0) {
				drawLeadingEdgeMarker(g);
			}
			drawMarker(g);
		}

		/// <summary>
		/// Draws bars through the newest point: bit 1 horizontal, bit 2 vertical, in the
		/// leading-edge pen.
		/// </summary>
		private void drawLeadingEdgeMarker(Graphics g)
		{
			int tmp;
			if ((edgeMode & 1) != 0) {
				// Extent over axis span over 2: extent 2, span 10 and dxwidth 500 give 0.1, a bar
				// reaching 50 pixels each side and an edgePixel of 100. A negative extent means 1,
				// the full plot width each side. A time axis uses the display span, others the
				// tick range.
				if (edgePercentX < 0) {
					if (edgeExtentX < 0) edgePercentX = 1;
					else edgePercentX = (acop.sca[0].log != 0 ? Math.Log(edgeExtentX) / Math.Log(10.0) : edgeExtentX) /
						(acop.sca[0].xtime != 0 ? acop.sca[0].dispSize : acop.sca[0].tick_max - acop.sca[0].tick_min) / 2;
					edgePixel = (int)((acop.aFrame.dxwidth) * edgePercentX * 2);
					if (edgePixel < edgeWidth) edgePixel = edgeWidth;
				}
				tmp = (int)((acop.aFrame.dxwidth) * edgePercentX);
				if (tmp < 1) tmp = 1;
				g.DrawLine(edgeStroke,
					  ix[edgeIndex] - tmp,
					  iy[edgeIndex],
					  ix[edgeIndex] + tmp,
					  iy[edgeIndex]);
			}
			// The vertical bar uses the y span and plot height the same way, without a minimum
			// length.
			if ((edgeMode & 2) != 0) {
				if (edgePercentY < 0) {
					if (edgeExtentY < 0) edgePercentY = 1;
					else edgePercentY = (acop.sca[1].log != 0 ? Math.Log(edgeExtentY) / Math.Log(10.0) : edgeExtentY) /
						(acop.sca[1].dispSize) / 2;
				}
				tmp = (int)((acop.aFrame.histRect.Height) * edgePercentY);
				g.DrawLine(edgeStroke,
					  ix[edgeIndex],
					  iy[edgeIndex] - tmp,
					  ix[edgeIndex],
					  iy[edgeIndex] + tmp);
			}
		}

		/// <summary>
		/// Draws a mark per shown point: at the stored marker value when acop.m_marker is 2, else
		/// at the current value.
		/// </summary>
		private void drawMarker(Graphics g)
		{
			int tmp, marx, mary, i;
			Pen usePen;
			// Nothing is drawn unless the owner enables markers and this trace keeps them.
			if (acop.m_marker == 0 || markerFlag == 0) return;
			// Default mode draws a short horizontal tick of ±m_markerWidth pixels with the owner's
			// shared pen, rebuilt when this trace's pen width differs from the last one used, and
			// only inside the plot height.
			if (acop.m_markerMode == 0) {
				if (acop.saveMarkerWidth != penWidth) {
					acop.markerStroke = AcopConst.createStroke(acop.m_markerColor, penWidth, AcopConst.PS_SOLID);
					acop.saveMarkerWidth = penWidth;
				}
				usePen = acop.markerStroke;
			} else usePen = mStroke;

			for (i = 0; i < npoints; i++) {
				if (dispOn[i] != 0) {
					mary = (acop.m_marker == 2) ? imy[i] : iy[i];
					marx = ix[i];
					if (acop.m_markerMode == 0) {
						if (mary > 0 && mary < acop.aFrame.histRect.Height) {
							g.DrawLine(usePen,
								  marx - acop.m_markerWidth, mary,
								  marx + acop.m_markerWidth, mary);
						}
					} else {
						// Other modes size bars like the leading-edge marker but scale X by
						// histRect.Width.
						if ((markerMode & 1) != 0) {
							if (markerPercentX < 0) {
								if (markerExtentX < 0) markerPercentX = 1;
								else markerPercentX = (acop.sca[0].log != 0 ? Math.Log(markerExtentX) / Math.Log(10.0) : markerExtentX) /
								  (acop.sca[0].xtime != 0 ? acop.sca[0].dispSize : acop.sca[0].tick_max - acop.sca[0].tick_min) / 2;
							}
							tmp = (int)((acop.aFrame.histRect.Width) * markerPercentX);
							if (tmp < 1) tmp = 1;
							g.DrawLine(usePen,
								  marx - tmp, mary,
								  marx + tmp, mary);

						}
						if ((markerMode & 2) != 0) {
							if (markerPercentY < 0) {
								if (markerExtentY < 0) markerPercentY = 1;
								else markerPercentY = (acop.sca[1].log != 0 ? Math.Log(markerExtentY) / Math.Log(10.0) : markerExtentY) /
								 (acop.sca[1].dispSize) / 2;
							}
							tmp = (int)((acop.aFrame.histRect.Height) * markerPercentY);
							g.DrawLine(usePen,
								  marx, mary - tmp,
								  marx, mary + tmp);
						}
					}
				}
			}
		}

		/// <summary>
		/// Returns the live ix array itself in annotation mode, else null.
		/// </summary>
		public int[] getAnnotationPoints()
		{
			if (dismode == AcopConst.mode_annotation)
				return ix;
			return null;
		}

		/// <summary>
		/// Returns the live ix array itself in status mode, else null.
		/// </summary>
		public int[] getStatusPoints()
		{
			if (dismode == AcopConst.mode_status)
				return ix;
			return null;
		}

		/// <summary>
		/// Maximum of y or x over the whole buffer, disabled slots included, unlike maxOf.
		/// </summary>
		public double getYDataMax(bool yFlag)
		{
			int i;
			// Starts from element 0, so the buffer must hold at least one point.
			double max = yFlag ? y[0] : x[0];
			if (yFlag) {
				for (i = 0; i < npoints; i++)
					if (y[i] > max)
						max = y[i];
			} else {
				for (i = 0; i < npoints; i++)
					if (x[i] > max)
						max = x[i];
			}
			return max;
		}

		public double getYDataMin(bool yFlag)
		{
			int i;
			double min = yFlag ? y[0] : x[0];
			if (yFlag) {
				for (i = 0; i < npoints; i++)
					if (y[i] < min)
						min = y[i];
			} else {
				for (i = 0; i < npoints; i++)
					if (x[i] < min)
						min = x[i];
			}
			return min;
		}

		/// <summary>
		/// Plain sum of y or x over the whole buffer.
		/// </summary>
		private double getYDataSum(bool yFlag)
		{
			int i;
			double sum = 0.0;
			if (yFlag) {
				for (i = 0; i < npoints; i++)
					sum += y[i];
			} else {
				for (i = 0; i < npoints; i++)
					sum += x[i];
			}
			return sum;
		}

		/// <summary>
		/// With yFlag the mean of y: each value weighted by the x step to the next point and the
		/// last by 1, over the x span plus 1 when acop.weightStatistics is set, else the plain
		/// average. Without yFlag, the y-weighted mean of x, Σxy / Σy.
		/// </summary>
		public	double getYDataMean(bool yFlag)
		{
			double sum = 0.0;
			double norm = getYDataSum(!yFlag);
			// Weighted example: x 0,1,3 and y 2,4,6 give 6 + 2·1 + 4·2 = 16 over 3 - 0 + 1 = 4, so
			// the mean is 4.
			if (yFlag) {
				sum = y[npoints - 1];
				for (int i = 1; i < npoints; i++) {
					norm = y[i - 1];
					if (acop.weightStatistics)
						norm *= (x[i] - x[i - 1]);
					sum += norm;
				}
				norm = acop.weightStatistics ? x[npoints - 1] - x[0] + 1 : npoints;
				return sum / norm;
			} else {
				// Centroid example: x 1,2,3 and y 1,1,2 give (1 + 2 + 6) / 4 = 2.25.
				for (int i = 0; i < npoints; i++)
					sum += x[i] * y[i];
				return sum / norm;
			}
		}

		/// <summary>
		/// Root mean square with the same weighting as getYDataMean; without yFlag it is sqrt(Σ
		/// y·x² / Σ y).
		/// </summary>
		public double getYDataRms( bool yFlag )
		{
			double sum = 0.0;
			double norm = getYDataSum( !yFlag );
			if ( yFlag )
			{
				// The last sample has weight 1, as in the mean.
				sum = y[npoints-1] * y[npoints-1];
				for ( int i = 1; i < npoints; i++ )
				{
					norm = y[i-1] * y[i-1];
					if ( acop.weightStatistics )
						norm *= ( x[i] - x[i-1] );
					sum += norm;
				}
				norm = acop.weightStatistics ? x[npoints-1] - x[0] + 1 : npoints;
				return Math.Sqrt( sum / norm );
			}
			else
			{		
				for ( int i = 0; i < npoints; i++ )
					sum += y[i] * x[i] * x[i];
				return Math.Sqrt( sum / norm );
			}
		}

		/// <summary>
		/// With yFlag, sqrt(rms² - mean²) from the two methods above; without yFlag, sqrt of the
		/// y-weighted spread of x around its centroid.
		/// </summary>
		public double getYDataStdDiv( bool yFlag )
		{
			double sum = 0.0;
			double norm = getYDataSum( !yFlag );
			double avg = getYDataMean( yFlag );
			if ( yFlag )
			{
				double rms = getYDataRms( yFlag );
				return Math.Sqrt( rms*rms - avg*avg );
			}
			else
			{
				for ( int i = 0; i < npoints; i++ )
					sum += y[i] * ( x[i] - avg ) * ( x[i] - avg );
				return Math.Sqrt( sum / norm );
			}
		}
	}
}
