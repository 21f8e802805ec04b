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
			Application.DoEvents();
		}

		public void Dispose() {
			form.Close();
		}

		static double[] range(int n) {
			return Enumerable.Range(0, n).Select(i => (double)i).ToArray();
		}

		/// <summary>Loads y over x = 0, 1, ... and returns the trace's y as it is drawn.</summary>
		double[] load(double[] y, int fft) {
			acop.FFT=fft;
			Assert.Equal(0, acop.setData(0, y, range(y.Length), Color.Blue));
			AcopHisto h=acop.getHisto(0);
			return h.y.Take(h.npoints).ToArray();
		}

		int bluePixels() {
			using(Bitmap image=new Bitmap(acop.Width, acop.Height)) {
				acop.DrawToBitmap(image, new Rectangle(0, 0, acop.Width, acop.Height));
				int n=0;
				for(int x=0; x<image.Width; ++x)
					for(int y=0; y<image.Height; ++y) {
						Color c=image.GetPixel(x, y);
						if( c.B>150 && c.R<100 && c.G<100 )
							n++;
					}
				return n;
			}
		}

		[Fact]
		public void EachDisplayModeDrawsTheTrace() {
			double[] y=range(40).Select(i => 1+Math.Sin(i/6.0)).ToArray();
			for(int mode=AcopConst.mode_polyline; mode<=AcopConst.mode_barline_bit; ++mode) {
				acop.DisplayMode=mode;
				Assert.Equal(0, acop.setData(0, y, range(40), Color.Blue));
				if( mode==AcopConst.mode_textbox ) {
					Assert.Equal(40, acop.textArea.Lines.Count(l => l.Length>0));
					Assert.True(bluePixels()==0, "textbox");
				}
				else
					Assert.True(bluePixels()>20, "mode "+mode);
			}
		}

		[Fact]
		public void FftModesTransformAKnownSignal() {
			double[] cos=range(64).Select(i => Math.Cos(2*Math.PI*8*i/64)).ToArray();
			double[] spectrum=load(cos, AcopConst.FFT_SPEKTRUM);
			Assert.Equal(0.5, spectrum[8], 3);
			Assert.All(spectrum.Where((v, i) => i!=8), v => Assert.True(Math.Abs(v)<1e-3));
			Assert.Equal(0.5, load(cos, AcopConst.FFT_REAL)[8], 3);
			Assert.Equal(0.0, load(cos, AcopConst.FFT_IMAGINARY)[8], 3);
			double[] sin=range(64).Select(i => Math.Sin(2*Math.PI*8*i/64)).ToArray();
			Assert.Equal(Math.PI/2, Math.Abs(load(sin, AcopConst.FFT_PHASE)[8]), 3);
		}

		[Fact]
		public void EachFitOnExactDataDrawsTheSameCurve() {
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
				Assert.Equal(fits[f], acop.getHisto(0).curveFitResults[0]);
				for(int i=0; i<exact.Length; ++i)
					Assert.True(Math.Abs(fitted[i]-exact[i])<1e-3*(1+Math.Abs(exact[i])), "fit "+fits[f]+" at "+i+": "+fitted[i]+" for "+exact[i]);
			}
		}

		[Fact]
		public void DifferentialAndIntegralStatisticsCountTheValuesInEachBin() {
			// x holds the bin edges 0, 1, 2, ...; the counts go in the bins' first points.
			double[] y={0.5, 1.5, 1.2, 3.7, 0.1, 2.2, 1.9, 3.3};
			Assert.Equal(new double[] {2, 3, 1, 2, 0, 0, 0, 0}, load(y, AcopConst.FFT_DIFFER_STATISTIC));
			Assert.Equal(new double[] {2, 5, 6, 8, 8, 8, 8, 8}, load(y, AcopConst.FFT_INTEGRAL_STATISTIC));
		}

		[Fact]
		public void StatisticsOfKnownData() {
			load(new double[] {1, 2, 3, 4}, 0);
			AcopHisto h=acop.getHisto(0);
			Assert.Equal(new[] {4, 1, 2.5, Math.Sqrt(7.5), Math.Sqrt(1.25)},
				new[] {h.getYDataMax(true), h.getYDataMin(true), h.getYDataMean(true), h.getYDataRms(true), h.getYDataStdDiv(true)});
		}

		[Fact]
		public void LogScalesKeepDecadesAndMapThem() {
			acop.YLog=true;
			load(new double[] {1, 10, 100, 1000}, 0);
			AcopScale y=acop.sca[1];
			Assert.Equal(new double[] {0, 3, 0, 3}, new[] {y.min, y.max, y.tick_min, y.tick_max});
			int height=acop.aFrame.histRect.Height;
			Assert.InRange(acop.getHisto(0).iy[1], height-height/3-1, height-height/3+1);
			y.setDispscale(Math.Pow(10, y.min), Math.Pow(10, y.max));
			Assert.Equal(3, y.max, 9);
		}
	}
}
