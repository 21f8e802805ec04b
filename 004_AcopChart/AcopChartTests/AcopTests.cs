/*
 * Tests Acop hosted in a shown 400 by 300 form. Each test sets options first, because DisplayMode,
 * FFT and the other settings apply only to traces loaded after them. It then loads traces with
 * setData or updateScreen and checks one of three things: the trace's buffers from getHisto, the
 * scales in sca, or counts of coloured pixels in a bitmap of the control. xUnit builds a new
 * instance for every test, so each test starts with its own Acop, and Dispose closes that test's
 * form.
 */
namespace AcopChart {
	using System;
	using System.Drawing;
	using System.Linq;
	using System.Windows.Forms;
	using Xunit;

	/// <summary>Traces loaded, transformed and drawn through Acop, in a shown form.</summary>
	public class AcopTests : IDisposable {
		readonly Form form=new Form();
		readonly Acop acop=new Acop();

		public AcopTests() {
			acop.Dock=DockStyle.Fill;
			form.ClientSize=new Size(400, 300);
			form.Controls.Add(acop);
			form.Show();
			// Lets the form handle its pending messages after Show, so the docked control is sized
			// and laid out before a test reads histRect or pixel positions.
			Application.DoEvents();
		}

		public void Dispose() {
			form.Close();
		}

		/// <summary>
		/// For example, range(3) gives {0, 1, 2}; the tests use it for x values and for sample
		/// indices.
		/// </summary>
		static double[] range(int n) {
			return Enumerable.Range(0, n).Select(i => (double)i).ToArray();
		}

		/// <summary>Loads y over x = 0, 1, ... and returns the trace's y as it is drawn.</summary>
		double[] load(double[] y, int fft) {
			// FFT must be set before setData, because the transform is applied while the trace is
			// loaded, and h.y then holds the result.
			acop.FFT=fft;
			Assert.Equal(0, acop.setData(0, y, range(y.Length), Color.Blue));
			AcopHisto h=acop.getHisto(0);
			// Only the first npoints values are returned, since the buffer behind h.y can be
			// longer than the loaded data.
			return h.y.Take(h.npoints).ToArray();
		}

		/// <summary>
		/// Each colour test accepts a band of values around its colour; green matches both
		/// Color.Green and Color.Lime.
		/// </summary>
		static bool blue(Color c) { return c.B>150 && c.R<100 && c.G<100; }
		static bool red(Color c) { return c.R>200 && c.G<80 && c.B<80; }
		static bool green(Color c) { return c.G>100 && c.R<80 && c.B<80; }
		static bool orange(Color c) { return c.R>200 && c.G>120 && c.G<200 && c.B<60; }
		static bool magenta(Color c) { return c.R>200 && c.B>200 && c.G<80; }

		/// <summary>
		/// Renders the whole control, including the frame and grid, and checks every pixel. A 400
		/// by 300 control means 120000 GetPixel calls.
		/// </summary>
		int pixels(Func<Color, bool> match) {
			using(Bitmap image=new Bitmap(acop.Width, acop.Height)) {
				acop.DrawToBitmap(image, new Rectangle(0, 0, acop.Width, acop.Height));
				int n=0;
				for(int x=0; x<image.Width; ++x)
					for(int y=0; y<image.Height; ++y) {
						Color c=image.GetPixel(x, y);
						if( match(c) )
							n++;
					}
				return n;
			}
		}

		[Fact]
		public void EachDisplayModeDrawsTheTrace() {
			double[] y=range(40).Select(i => 1+Math.Sin(i/6.0)).ToArray();
			// Steps through every integer from mode_polyline to mode_barline_bit. In textbox mode
			// the values go to textArea as 40 lines, and no blue trace is painted.
			for(int mode=AcopConst.mode_polyline; mode<=AcopConst.mode_barline_bit; ++mode) {
				acop.DisplayMode=mode;
				Assert.Equal(0, acop.setData(0, y, range(40), Color.Blue));
				if( mode==AcopConst.mode_textbox ) {
					Assert.Equal(40, acop.textArea.Lines.Count(l => l.Length>0));
					Assert.True(pixels(blue)==0, "textbox");
				}
				else
					Assert.True(pixels(blue)>20, "mode "+mode);
			}
		}

		[Fact]
		public void FftModesTransformAKnownSignal() {
			// Eight whole cycles in 64 samples put all the energy in bin 8; a unit cosine is
			// expected to read 0.5 there and near zero at every other returned point.
			double[] cos=range(64).Select(i => Math.Cos(2*Math.PI*8*i/64)).ToArray();
			double[] spectrum=load(cos, AcopConst.FFT_SPEKTRUM);
			Assert.Equal(0.5, spectrum[8], 3);
			Assert.All(spectrum.Where((v, i) => i!=8), v => Assert.True(Math.Abs(v)<1e-3));
			Assert.Equal(0.5, load(cos, AcopConst.FFT_REAL)[8], 3);
			Assert.Equal(0.0, load(cos, AcopConst.FFT_IMAGINARY)[8], 3);
			double[] sin=range(64).Select(i => Math.Sin(2*Math.PI*8*i/64)).ToArray();
			// A sine is a cosine shifted by a quarter cycle, so its phase at bin 8 is π/2; only
			// the magnitude is checked, which leaves the sign free.
			Assert.Equal(Math.PI/2, Math.Abs(load(sin, AcopConst.FFT_PHASE)[8]), 3);
		}

		[Fact]
		public void EachFitOnExactDataDrawsTheSameCurve() {
			// Curve f is exactly the model of fits[f], so the fitted trace must reproduce it. The
			// tolerance is relative: for the line at x = 20, y is 41 and the allowed error is
			// 0.042.
			Func<double, double>[] curves={
				x => 2*x+1,
				x => 2*Math.Exp(0.1*x),
				x => 1+5*Math.Exp(-(x-10)*(x-10)/(2*3.0*3.0)),
				x => 0.5*x*x-3*x+2,
				x => 0.01*x*x*x-0.2*x*x+x-4,
				x => 0.001*Math.Pow(x, 4)-0.03*x*x*x+0.2*x*x-x+3};
			int[] fits={AcopConst.FFT_LINE_FIT, AcopConst.FFT_EXPONENTIAL_FIT, AcopConst.FFT_GAUSSIAN_FIT,
				AcopConst.FFT_POLYNORM_QUADRTIC_FIT, AcopConst.FFT_POLYNORM_CUBIC_FIT, AcopConst.FFT_POLYNORM_QUARTIC_FIT};
			for(int f=0; f<fits.Length; ++f) {
				double[] exact=range(21).Select(curves[f]).ToArray();
				double[] fitted=load(exact, fits[f]);
				// curveFitResults[0] records which fit was applied.
				Assert.Equal(fits[f], acop.getHisto(0).curveFitResults[0]);
				for(int i=0; i<exact.Length; ++i)
					Assert.True(Math.Abs(fitted[i]-exact[i])<1e-3*(1+Math.Abs(exact[i])), "fit "+fits[f]+" at "+i+": "+fitted[i]+" for "+exact[i]);
			}
		}

		[Fact]
		public void DifferentialAndIntegralStatisticsCountTheValuesInEachBin() {
			// x holds the bin edges 0, 1, 2, ...; the counts go in the bins' first points.
			double[] y={0.5, 1.5, 1.2, 3.7, 0.1, 2.2, 1.9, 3.3};
			// Counting with bins [0,1), [1,2) and so on: 0.5 and 0.1 give 2, then 1.5, 1.2 and 1.9
			// give 3, 2.2 gives 1, and 3.7 and 3.3 give 2. The integral is the running sum 2, 5,
			// 6, 8.
			Assert.Equal(new double[] {2, 3, 1, 2, 0, 0, 0, 0}, load(y, AcopConst.FFT_DIFFER_STATISTIC));
			Assert.Equal(new double[] {2, 5, 6, 8, 8, 8, 8, 8}, load(y, AcopConst.FFT_INTEGRAL_STATISTIC));
		}

		[Fact]
		public void StatisticsOfKnownData() {
			load(new double[] {1, 2, 3, 4}, 0);
			AcopHisto h=acop.getHisto(0);
			// For 1..4 the mean is 2.5 and the rms is sqrt(30/4). The deviation is sqrt(5/4),
			// which divides the squared deviations by n, not n-1.
			Assert.Equal(new[] {4, 1, 2.5, Math.Sqrt(7.5), Math.Sqrt(1.25)},
				new[] {h.getYDataMax(true), h.getYDataMin(true), h.getYDataMean(true), h.getYDataRms(true), h.getYDataStdDiv(true)});
		}

		[Fact]
		public void LogScalesKeepDecadesAndMapThem() {
			// YLog is set before the data, so the scale holds decades: 1..1000 gives 0..3.
			acop.YLog=true;
			load(new double[] {1, 10, 100, 1000}, 0);
			AcopScale y=acop.sca[1];
			Assert.Equal(new double[] {0, 3, 0, 3}, new[] {y.min, y.max, y.tick_min, y.tick_max});
			int height=acop.aFrame.histRect.Height;
			// The value 10 lies one decade out of three, so its pixel is a third of the height up
			// from the bottom, allowing one pixel for rounding.
			Assert.InRange(acop.getHisto(0).iy[1], height-height/3-1, height-height/3+1);
			// setDispscale takes values in data units and stores their logarithms, so 10^0..10^3
			// gives back max 3.
			y.setDispscale(Math.Pow(10, y.min), Math.Pow(10, y.max));
			Assert.Equal(3, y.max, 9);
		}

		[Fact]
		public void AppendingWrapsPastTheBufferEndWithAGapAndTheLeadingEdgeAtTheNewestPoint() {
			// Wrapping is on, with a two-point gap and both leading-edge lines in red. The first
			// append after a full buffer writes index 0, and the calls return 0, 1 and 2.
			acop.LeadingEdgeMotion=1;
			acop.LeadingEdgeGapSize=2;
			acop.LeadingEdgeMode=3;
			acop.LeadingEdgeColor=Color.Red;
			Assert.Equal(0, acop.setData(0, new double[] {0, 0, 0, 0, 0, 10}, null, Color.Blue));
			for(int i=0; i<3; ++i)
				Assert.Equal(i, acop.updateScreen(0, true, new double[] {5+i}, 1, -1, null));
			AcopHisto h=acop.getHisto(0);
			// Three appends fill indices 0..2, the two gap points 3 and 4 are disabled, and index
			// 5 still holds the old 10.
			Assert.Equal(new double[] {5, 6, 7, 0, 0, 10}, h.y);
			Assert.Equal(new[] {0, 0, 0, 1, 1, 0}, h.disable.Select(c => (int)c));
			Assert.Equal(2, h.edgeIndex);
			Assert.True(pixels(red)>0);
		}

		[Fact]
		public void AppendingPastTheBufferEndWithoutMotionShiftsTheTraceLeft() {
			// Without motion each append shifts the trace left by one: 1..6, then 7, then 8 gives
			// 3..8.
			Assert.Equal(0, acop.setData(0, new double[] {1, 2, 3, 4, 5, 6}, null, Color.Blue));
			acop.updateScreen(0, true, new double[] {7}, 1, -1, null);
			acop.updateScreen(0, true, new double[] {8}, 1, -1, null);
			Assert.Equal(new double[] {3, 4, 5, 6, 7, 8}, acop.getHisto(0).y);
			// Seven values for a six-point buffer return -7, and null data returns -1; neither
			// call changes the buffer.
			Assert.Equal(-7, acop.updateScreen(0, true, new double[7], 7, -1, null));
			Assert.Equal(-1, acop.updateScreen(0, true, null, 1, -1, null));
			Assert.Equal(new double[] {3, 4, 5, 6, 7, 8}, acop.getHisto(0).y);
		}

		[Fact]
		public void AppendingWithoutMotionKeepsTheGapAheadOfTheNewestPoint() {
			acop.LeadingEdgeGapSize=2;
			// With a gap of 2 and no motion, one append shifts the trace by 3. range(10) plus 100
			// leaves 3..9, 100 in the first eight entries, and the last two are disabled.
			Assert.Equal(0, acop.setData(0, range(10), null, Color.Blue));
			AcopHisto h=acop.getHisto(0);
			for(int i=0; i<3; ++i) {
				acop.updateScreen(0, true, new double[] {100+i}, 1, -1, null);
				Assert.Equal(range(10).Skip(3+i).Take(7-i).Concat(Enumerable.Range(100, i+1).Select(v => (double)v)), h.y.Take(8));
				Assert.Equal(new[] {1, 1}, h.disable.Skip(8).Select(c => (int)c));
			}
		}

		[Fact]
		public void AnEmptyBufferTakesAppendedPointsAndAZeroScaleLeavesThemUnscaled() {
			// setData with no data and a buffer size of 4 makes a trace whose points are all
			// disabled. The first append enables point 0 and stores 5 and 2 as given, while both
			// scales are 0.
			acop.XScale=0;
			acop.YScale=0;
			Assert.Equal(0, acop.setData(0, null, null, Color.Blue, null, null, 4));
			AcopHisto h=acop.getHisto(0);
			Assert.Equal(new[] {1, 1, 1, 1}, h.disable.Select(c => (int)c));
			acop.updateScreen(0, true, new double[] {5}, 1, -1, new double[] {2});
			Assert.Equal(new double[] {5, 2, 0}, new double[] {h.y[0], h.x[0], h.disable[0]});
		}

		[Fact]
		public void ARasterHistogramSpansTheFrameAndHorizontalGridLinesReachItsRightEdge() {
			acop.DisplayMode=AcopConst.mode_histogram_rastoring;
			AcopFrame f=acop.aFrame;
			f.histogramPosition=2;
			// 40 scale units in 325 pixels, aligned right: the span starts past the frame's left edge.
			Assert.Equal(0, acop.setData(0, range(40), null, Color.Blue));
			// histRect is 325 pixels wide, because prepareDraw takes 75 pixels from the 400-pixel
			// client width. Right alignment puts the span at 5..325.
			Assert.Equal(new[] {5, f.histRect.Width}, new[] {f.xleft, f.xright});
			acop.loadAxis(1, 1, new double[] {5}, new[] {Color.Orange}, new[] {AcopConst.PS_SOLID}, new[] {3});
			using(Bitmap image=new Bitmap(acop.Width, acop.Height)) {
				acop.DrawToBitmap(image, new Rectangle(0, 0, acop.Width, acop.Height));
				// Maps y = 5 to a pixel the same way prepareDraw maps the zero line. The check 3
				// pixels inside the right edge shows the grid line runs the full width.
				int y=f.histRect.Y+(int)(f.histRect.Height-(5-acop.sca[1].min)/acop.sca[1].dispSize*f.histRect.Height);
				Assert.True(orange(image.GetPixel(f.histRect.Right-3, y)));
			}
			// More points than pixels on a scale range under 2: the span is the whole frame.
			Assert.Equal(0, acop.setData(0, range(1000), range(1000).Select(v => v/1000).ToArray(), Color.Blue));
			Assert.Equal(new[] {0, f.histRect.Width}, new[] {f.xleft, f.xright});
		}

		[Fact]
		public void ReadingBackGivesTheDataAsDrawnUpToADisabledPoint() {
			// The drawn data is x + 10 and 2 * y, and the disabled fourth point ends the copy.
			// Three values are returned and the fourth slots are left at 0.
			acop.XShift=10;
			acop.YScale=2;
			Assert.Equal(0, acop.setData(0, new double[] {1, 2, 3, 4}, new double[] {0, 1, 2, 3}, Color.Blue, new byte[] {0, 0, 0, 1}));
			double[] y=new double[4], x=new double[4];
			Assert.Equal(3, acop.getDrawnData(0, y, x, -1, 0));
			Assert.Equal(new double[] {2, 4, 6, 0}, y);
			Assert.Equal(new double[] {10, 11, 12, 0}, x);
			// Starting at the disabled point returns an error instead of a count.
			Assert.Equal(-9, acop.getDrawnData(0, y, x, -1, 3));
			// An x array shorter than the range takes what fits.
			double[] shortX=new double[2];
			Assert.Equal(3, acop.getDrawnData(0, y, shortX, -1, 0));
			Assert.Equal(new double[] {10, 11}, shortX);
		}

		[Fact]
		public void TheIndexAtAnXValueAndAtTheEdges() {
			Assert.Equal(0, acop.setData(0, new double[] {1, 2, 3, 4, 5}, new double[] {0, 1, 2, 3, 4}, Color.Blue));
			// An x between points gives the nearest index: 1.2 gives 1 and 2.8 gives 3. Values
			// outside the data give the first or last index.
			Assert.Equal(1, acop.getHistoIndex(0, 1.2));
			Assert.Equal(3, acop.getHistoIndex(0, 2.8));
			Assert.Equal(0, acop.getHistoIndex(0, -5));
			Assert.Equal(4, acop.getHistoIndex(0, 100));
		}

		[Fact]
		public void ExtraGridLinesOnBothAxes() {
			Assert.Equal(0, acop.setData(0, new double[] {1, 9}, null, Color.Blue));
			Assert.Equal(0, pixels(green)+pixels(orange));
			acop.loadAxis(0, 1, new double[] {0.5}, new[] {Color.Green}, new[] {AcopConst.PS_SOLID}, new[] {3});
			acop.loadAxis(1, 1, new double[] {5}, new[] {Color.Orange}, new[] {AcopConst.PS_SOLID}, new[] {3});
			// A 3-pixel line crosses the whole frame, so it covers more pixels than the frame's
			// height or width.
			Assert.True(pixels(green)>acop.aFrame.histRect.Height);
			Assert.True(pixels(orange)>acop.aFrame.histRect.Width);
			// A line in entry 0's colour after one in another colour is drawn in its own colour.
			acop.loadAxis(1, 3, new double[] {2, 5, 8}, new[] {Color.Orange, Color.Magenta, Color.Orange}, new[] {AcopConst.PS_SOLID, AcopConst.PS_SOLID, AcopConst.PS_SOLID}, new[] {3, 3, 3});
			Assert.True(pixels(orange)>pixels(magenta));
		}

		[Fact]
		public void AKeptTraceIsDrawnInTheKeepPen() {
			Assert.Equal(0, acop.setData(0, new double[] {1, 9, 3}, null, Color.Blue));
			acop.KeepColor=Color.Magenta;
			acop.keephisto(0);
			Assert.Equal(0, pixels(blue));
			Assert.True(pixels(magenta)>20);
		}

		/// <summary>
		/// Calls Acop's protected mouse overrides by reflection with built event args, so no real
		/// input is needed.
		/// </summary>
		void raise(string handler, EventArgs e) {
			typeof(Acop).GetMethod(handler, System.Reflection.BindingFlags.NonPublic|System.Reflection.BindingFlags.Instance).Invoke(acop, new object[] {e});
		}

		void mouse(string handler, int x, int y) {
			raise(handler, new MouseEventArgs(MouseButtons.Left, 1, x, y, 0));
		}

		[Fact]
		public void MouseEventsGiveIndexAndUserCoordinatesAndADraggedRectangleZooms() {
			Assert.Equal(0, acop.setData(0, new double[] {0, 10, 20, 30, 40}, new double[] {0, 1, 2, 3, 4}, Color.Blue));
			System.Collections.Generic.List<AcopEvent> events=new System.Collections.Generic.List<AcopEvent>();
			acop.AcopMouseEvent+=(sender, e) => events.Add(e);
			AcopHisto h=acop.getHisto(0);
			// ix and iy are relative to histRect, which OnPaint translates to, so the frame's
			// offset is added to get control coordinates.
			Point p=new Point(h.ix[2]+acop.aFrame.histRect.X, h.iy[2]+acop.aFrame.histRect.Y);
			foreach(string handler in new[] {"OnMouseMove", "OnMouseClick", "OnMouseDoubleClick"})
				mouse(handler, p.X, p.Y);
			// The event types asserted are move 1, click 2 and double click 6, each at index 2 and
			// user point (2, 20).
			Assert.Equal(new[] {1, 2, 6}, events.Select(e => e.getEventType()));
			Assert.All(events, e => Assert.Equal(2, e.getArrayIndex()));
			Assert.Equal(2, events[0].getMousePositionX(), 1);
			Assert.Equal(20, events[0].getMousePositionY(), 0);

			events.Clear();
			// Dragging from point 2 to point 3 is about 80 pixels across, well over the 3-pixel
			// minimum. It raises press 7, move 1 and zoom 3.
			mouse("OnMouseDown", p.X, p.Y);
			Point q=new Point(h.ix[3]+acop.aFrame.histRect.X, h.iy[3]+acop.aFrame.histRect.Y);
			mouse("OnMouseMove", q.X, q.Y);
			mouse("OnMouseUp", q.X, q.Y);
			AcopEvent zoom=events.Last();
			Assert.Equal(new[] {7, 1, 3}, events.Select(e => e.getEventType()));
			Assert.Equal(new double[] {2, 3, 20, 30}, new[] {zoom.getZoomXMin(), zoom.getZoomXMax(), zoom.getZoomYMin(), zoom.getZoomYMax()}.Select(v => Math.Round(v)));
			Assert.True(acop.isZoomedFlag);
			Assert.Equal(zoom.getZoomXMin(), acop.sca[0].min, 6);

			Rectangle icon=acop.aFrame.zoomIcon;
			// A click inside the zoom icon calls unzoom, which restores the x range 0..4.
			mouse("OnMouseClick", icon.X+2, icon.Y+2);
			Assert.False(acop.isZoomedFlag);
			Assert.Equal(new double[] {0, 4}, new[] {acop.sca[0].min, acop.sca[0].max});

			events.Clear();
			raise("OnMouseEnter", EventArgs.Empty);
			raise("OnMouseLeave", EventArgs.Empty);
			Assert.Equal(new[] {4, 5}, events.Select(e => e.getEventType()));
		}

		[Fact]
		public void AveragingSmoothsSuccessiveTracesAndMarkersAndTagColoursAreDrawn() {
			acop.Averaging=2;
			// Averaging 2 gives these steps: the first trace stores 2, the second gives 2 + (4 -
			// 2)/2 = 3, and the third, weighted 1/2, gives 3 + (6 - 3)/2 = 4.5.
			acop.setData(0, new double[] {2, 2, 2, 2}, null, Color.Blue);
			Assert.Equal(new double[] {3, 3, 3, 3}, load(new double[] {4, 4, 4, 4}, 0));
			Assert.Equal(new double[] {4.5, 4.5, 4.5, 4.5}, load(new double[] {6, 6, 6, 6}, 0));

			acop.Averaging=1;
			acop.DisplayMode=AcopConst.mode_dots;
			acop.DrawWidth=3;
			acop.Tagging=true;
			// With Tagging on, point 1 is drawn red instead of the trace's blue.
			acop.PTagColorArray=new[] {Color.Blue, Color.Red, Color.Blue, Color.Blue};
			Assert.Equal(0, acop.setData(0, new double[] {1, 2, 3, 4}, null, Color.Blue));
			Assert.True(pixels(red)>0);
			acop.MarkerColor=Color.Lime;
			Assert.Equal(0, pixels(green));
			// The Marker setter runs setmarkerflag and prepareDraw, so the lime marks appear
			// without reloading the data.
			acop.Marker=1;
			Assert.True(pixels(green)>0);
		}
	}
}
