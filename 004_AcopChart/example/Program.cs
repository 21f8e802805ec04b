namespace AcopExample {
	using System;
	using System.Windows.Forms;
	using AcopChart;
	using Color = System.Drawing.Color;

	/// <summary>
	/// Shows an Acop with a computed trace. Arguments: the display mode and the FFT or fit mode,
	/// each by name or number (see the two lists below); the trace's statistics go to the console.
	/// </summary>
	static class Program {
		static readonly string[] displayModes={"polyline", "barline", "histogram", "dots", "histogram_rastoring",
			"rectangle", "circle", "textbox", "polyline_dots", "barline_dots", "histogram_dots",
			"histogram_rastoring_dots", "barline_histo", "barline_histo_dots", "polyline_cross", "annotation",
			"status", "barline_ganttplot", "barline_bit"};
		static readonly string[] fftModes={"none", "spectrum", "phase", "spectrum_phase", "real_imaginary", "real",
			"imaginary", "inverse", "differential", "integral", "line", "exponential", "gaussian", "quadratic",
			"cubic", "quartic"};

		static int choose(string[] args, int i, string[] names) {
			if( args.Length<=i )
				return 0;
			int n=Array.IndexOf(names, args[i]);
			return n>=0 ? n : int.Parse(args[i]);
		}

		[STAThread]
		static void Main(string[] args) {
			// A noisy Gaussian; for the exponential fit, a noisy exponential decay.
			bool exponential=args.Length>1 && choose(args, 1, fftModes)==Array.IndexOf(fftModes, "exponential");
			Random noise=new Random(1);
			double[] x=new double[200], y=new double[200];
			for(int i=0; i<x.Length; ++i) {
				x[i]=i;
				y[i]=(exponential ? 8*Math.Exp(-i/50.0) : 1+8*Math.Exp(-(i-100.0)*(i-100.0)/(2*15*15)))+0.3*noise.NextDouble();
			}
			Acop acop=new Acop();
			acop.Dock=DockStyle.Fill;
			acop.DisplayMode=choose(args, 0, displayModes);
			acop.FFT=choose(args, 1, fftModes);
			acop.XExtent=2;
			acop.YExtent=0.4;
			// Trace 1 is appended to on a timer, one point at a time: it wraps to the start past its
			// buffer's end, with a gap and the leading edge at the newest point.
			acop.LeadingEdgeMotion=1;
			acop.LeadingEdgeGapSize=5;
			acop.LeadingEdgeMode=3;
			acop.LeadingEdgeXExtent=4;
			acop.LeadingEdgeYExtent=0.5;
			acop.WrapAround=true;
			int fft=acop.FFT;
			acop.FFT=0;
			double[] live=new double[x.Length];
			for(int i=0; i<live.Length; ++i)
				live[i]=0.5+0.3*noise.NextDouble();
			acop.setData(1, live, x, Color.Red);
			acop.FFT=fft;
			// Extra grid lines at x 100 and y 5.
			acop.loadAxis(0, 1, new double[] {100}, new Color[] {Color.Green}, new int[] {1}, new int[] {2});
			acop.loadAxis(1, 1, new double[] {5}, new Color[] {Color.Orange}, new int[] {1}, new int[] {2});
			acop.AcopMouseEvent+=(sender, e) => Console.WriteLine(
				"event {0}: index {1} at ({2:G4}, {3:G4}); zoom x {4:G4}..{5:G4} y {6:G4}..{7:G4} secondary y {8:G4}..{9:G4}",
				e.getEventType(), e.getArrayIndex(), e.getMousePositionX(), e.getMousePositionY(), e.getZoomXMin(),
				e.getZoomXMax(), e.getZoomYMin(), e.getZoomYMax(), e.getSecondaryYMin(), e.getSecondaryYMax());
			int step=0;
			Timer timer=new Timer();
			timer.Interval=100;
			timer.Tick+=(sender, e) => acop.updateScreen(1, true, new double[] {1+0.5*Math.Sin(step++/10.0)}, 1, -1, null);
			timer.Start();
			Form form=new Form();
			form.Text="Acop example: "+displayModes[acop.DisplayMode]+", "+fftModes[acop.FFT];
			form.ClientSize=new System.Drawing.Size(640, 400);
			form.Controls.Add(acop);
			int ret=acop.setData(0, y, x, Color.Blue);
			AcopHisto trace=acop.getHisto(0);
			Console.WriteLine("setData {0}: max {1:G5} min {2:G5} mean {3:G5} rms {4:G5} std {5:G5}", ret,
				trace.getYDataMax(true), trace.getYDataMin(true), trace.getYDataMean(true),
				trace.getYDataRms(true), trace.getYDataStdDiv(true));
			Application.Run(form);
		}
	}
}
