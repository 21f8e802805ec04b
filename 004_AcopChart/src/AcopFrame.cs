namespace AcopChart {
	using System;
	using Drawing = System.Drawing;
	using Color = System.Drawing.Color;

	/** This class controls the frame, which is the main plotting area.
	 */
	public class AcopFrame {
		protected internal Color frameForeColor;
		protected internal Drawing.SolidBrush framBrush ;
		protected internal Drawing.Font frameFont;
		protected internal bool leftTimeLabel	=false;
		protected internal bool absTimeDisplay;
		protected internal int histogramPosition=0;
		protected internal Drawing.Rectangle histRect;
		protected internal bool drawFlag			=false;
		protected internal int ZoomExtent;
		protected internal Drawing.Rectangle zoomIcon;
		protected internal int xleft, xright, dxwidth, absxleft;

		/** Constructor. Sets some default values. */
		public AcopFrame() {
			histRect=new Drawing.Rectangle();
			zoomIcon=new Drawing.Rectangle();
			ZoomExtent=36;
		}
 
		/// <summary>
		/// Works out the horizontal plot span; only raster histograms narrow and shift it so each
		/// data point gets a whole number of pixels.
		/// </summary>
		protected internal void getOxleftright(AcopHisto pHisto, AcopScale pScale) {
			// The span is the whole frame unless a raster histogram narrows it below.
			xleft=0;
			xright=histRect.Width;
			if( pHisto.dismode==AcopConst.mode_histogram_rastoring ) {
				// At most one pixel column per scale unit; below 2, npoints-1 (or 1) is used
				// instead.
				dxwidth=Math.Min(histRect.Width,(int)(pScale.max - pScale.min));
				if( dxwidth < 2)
					dxwidth = pHisto.npoints>2 ? pHisto.npoints-1 : 1;

				// enlarge the amount of points occupied if the window width is wide
				if( histRect.Width>=dxwidth ) {
					int m,n,nadjust;
					// Example: Width 500, dxwidth 120 gives m=4, n=500%4=0, nadjust=500%120=20
					// unused pixels.
					m=histRect.Width/dxwidth;   //m-1 to be enlarged number of each original point area
					n=histRect.Width%m;           //total cannot be enlarged points
					nadjust=(histRect.Width-n)%dxwidth;     // to be abandanted always !!! no effects of orders

					// histogramPosition 0 aligns the span left, 2 aligns it right, and anything
					// else centers it.
					if( histogramPosition==0 ) {
						xleft = 0;
						xright = histRect.Width - nadjust - n;
					}
					else if( histogramPosition==2 ) {
						xleft = nadjust + n;
						xright = histRect.Width;
					}
					else {
						xleft=nadjust/2;
						xright=histRect.Width-(nadjust-nadjust/2)-n;
					}
				}
			}
			
			// Recomputed from the final edges; absxleft adds the rect's X so the span is in
			// control coordinates.
			dxwidth=xright-xleft;
			absxleft=xleft+histRect.X;
		}
	}
}
