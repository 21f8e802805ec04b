namespace AcopChart {
	using System;
	using Color = System.Drawing.Color;

	/// <summary>
	/// One scale of the chart (x, y or the secondary y). min, max and dispSize are the displayed
	/// range; on a log scale they hold log10 of the values. usermin and usermax are the range the
	/// user set, and tick_min..tick_max the round tick positions inside min..max.
	/// </summary>
	public class AcopScale {
		protected internal double min, max, dispSize;
		protected internal int log;
		protected internal int xtime;
		protected internal int time_scale;
		protected internal double usermin, usermax, userSize;
		protected internal bool bestScale;
		protected internal double tick_min, tick_max, tick_step;
		protected internal Color gridLineColor;

		/** Constructor. A linear scale over 0..1 that takes its range from the data. */
		public AcopScale() {
			usermin=0; usermax=1; userSize=1;
			bestScale=true;
			time_scale=AcopConst.tScale_second;
			gridLineColor=Color.LightGray;
			setDispscale(usermin, usermax);
			scaleToGrid();
		}

		/// <summary>
		/// Sets the displayed range from plain values; a log scale keeps their log10.
		/// </summary>
		protected internal void setDispscale(double min, double max) {
			if( log!=0 ) {
				min=Math.Log(AcopConst.log_check(min))/Math.Log(10.0);
				max=Math.Log(AcopConst.log_check(max))/Math.Log(10.0);
			}
			this.min=min;
			this.max=max;
			dispSize=max-min;
		}

		/// <summary>
		/// Puts tick_min and tick_max at round steps (1, 2 or 5 times a power of ten, whole decades
		/// on a log scale) inside min..max; with bestScale set, min..max widen out to the steps
		/// around them first.
		/// </summary>
		protected internal void scaleToGrid() {
			if( !(dispSize>0) ) {
				tick_min=min; tick_max=max; tick_step=0;
				return;
			}
			double step=Math.Pow(10, Math.Floor(Math.Log10(dispSize/5)));
			if( dispSize/step>25 ) step*=5;
			else if( dispSize/step>10 ) step*=2;
			if( log!=0 && step<1 ) step=1;
			tick_step=step;
			if( bestScale ) {
				min=Math.Floor(min/step+1e-9)*step;
				max=Math.Ceiling(max/step-1e-9)*step;
				dispSize=max-min;
			}
			tick_min=Math.Ceiling(min/step-1e-9)*step;
			tick_max=Math.Floor(max/step+1e-9)*step;
		}
	}
}
