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
