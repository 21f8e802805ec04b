namespace AcopChart {
	using System;
	using System.Windows.Forms;
	using Drawing = System.Drawing;
	using Color = System.Drawing.Color;
	using Graphics = System.Drawing.Graphics;
	using Pen = System.Drawing.Pen;

	/// <summary>
	/// The chart control: the x, y and secondary y scales, the frame, the traces (AcopHisto) and
	/// the extra grid lines of the axes (AcopAxis). A trace is loaded with setData and drawn in the
	/// display mode, FFT or fit set before it.
	/// </summary>
	public class Acop : UserControl {
		protected internal AcopScale[] sca;
		protected internal AcopFrame aFrame;
		protected internal AcopHisto[] histo;
		protected internal AcopAxis[] axis;
		/// <summary>Shows the traces of the textbox mode; the traces reach it also as listTextBox.</summary>
		protected internal TextBox textArea;
		protected internal TextBox listTextBox { get { return textArea; } }

		// display
		protected internal int displayMode, globalDisplayMode;
		protected internal int drawWidth=1, drawStyle=AcopConst.PS_SOLID;
		protected internal bool forceWidth;
		protected internal bool colorfilled;
		protected internal int barlineColorFilled;
		protected internal double m_xExtent=1, m_yExtent=1;
		protected internal double _XShift, _XScale=1, _YShift, _YScale=1;
		protected internal bool invert;
		protected internal double ganttBitDisplayBase, ganttBitDisplayHeight=1;
		protected internal int bitDisplayMask;
		protected internal bool errWindowOn;
		protected internal double e_xmin, e_xmax, e_ymin, e_ymax;
		protected internal Color m_errorColor=Color.Red;
		protected internal bool weightStatistics;
		protected internal bool appendLineIndexInTextMode;
		protected internal int keepWidth=1, keepStyle=AcopConst.PS_SOLID;
		protected internal Color keepColor=Color.Gray;
		// leading edge
		protected internal Color _LeadingEdgeColor=Color.Red;
		protected internal int _LeadingEdgeGapSize, _LeadingEdgeMode, _LeadingEdgeMotion;
		protected internal int _LeadingEdgeStyle=AcopConst.PS_SOLID, _LeadingEdgeWidth=1;
		protected internal double _LeadingEdgeXExtent=-1, _LeadingEdgeYExtent=-1;
		// marker
		protected internal int m_marker;
		protected internal Color m_markerColor=Color.Blue;
		protected internal int m_markerMode, m_markerStyle=AcopConst.PS_SOLID, m_markerWidth=2;
		protected internal double m_markerXExtent=-1, m_markerYExtent=-1;
		protected internal Pen markerStroke;
		protected internal int saveMarkerWidth;
		// tagging
		protected internal bool m_tagging;
		protected internal Color m_tagColor=Color.Red;
		protected internal Color m_tagBackColor;
		protected internal Color[] pTagColorArray;
		protected internal int nElement;
		// wrap around
		protected internal bool wrapAround;
		protected internal double wrapxmin, wrapxmax;
		// averaging
		protected internal int m_averaging=1;
		protected double[][] averageData;
		protected int[] averageCount;
		// state shared with the traces
		protected internal int fft;
		protected internal bool scaleEnable, referenceEnable;
		protected internal int histIndex, lastDisp, lastTagHisto, m_histstart, m_lock;
		protected internal int rescaleFlag, rescaleTextFlag;
		protected internal bool isZoomedFlag;
		protected internal int yzero;
		protected internal Drawing.Rectangle tagRect, histRoundRect;

		public Acop() {
			sca=new AcopScale[3];
			for(int i=0; i<sca.Length; ++i)
				sca[i]=new AcopScale();
			aFrame=new AcopFrame();
			histo=new AcopHisto[AcopConst.MAX_DISPLAY];
			for(int i=0; i<histo.Length; ++i)
				histo[i]=new AcopHisto(this, i);
			axis=new AcopAxis[AcopConst.MAX_AXIS];
			for(int i=0; i<axis.Length; ++i)
				axis[i]=new AcopAxis(this, i);
			averageData=new double[AcopConst.MAX_DISPLAY][];
			averageCount=new int[AcopConst.MAX_DISPLAY];
			textArea=new TextBox();
			textArea.Multiline=true;
			textArea.ReadOnly=true;
			textArea.ScrollBars=ScrollBars.Vertical;
			textArea.Visible=false;
			Controls.Add(textArea);
			BackColor=Color.White;
			DoubleBuffered=true;
			prepareDraw();
		}

		/// <summary>
		/// Loads trace index: y data (an array of double, float, int, short, byte or long, or text
		/// for the textbox mode), x data (null counts 0, 1, 2, ...), the colour, and optionally the
		/// disable array (non-zero hides a point), x labels and a buffer size larger than the data.
		/// The scales with bestScale set then take the range of the shown traces. Returns
		/// setHisto's code: 0, or -1 when the data or the scales allow no trace.
		/// </summary>
		public int setData(int index, object yData, object xData, Color color, object disable=null, string[] xLabels=null, int bufferSize=0) {
			AcopHisto h=histo[index];
			setDisplayMode(h);
			int ret=h.setHisto(yData, xData, disable, xLabels, 0, bufferSize, color);
			if( ret!=0 )
				return ret;
			h.displayON=1;
			aFrame.drawFlag=true;
			lastDisp=index;
			if( m_lock==0 )
				m_histstart=index;
			autoScale();
			prepareDraw();
			return ret;
		}

		/// <summary>The trace of an index, for its statistics and its annotation and status points.</summary>
		public AcopHisto getHisto(int index) {
			return histo[index];
		}

		/// <summary>Turns the display mode into the trace's drawing mode, dots and bar-histo flags.</summary>
		void setDisplayMode(AcopHisto h) {
			int m=displayMode;
			h.disBarHisto=(m==AcopConst.mode_barline_histo || m==AcopConst.mode_barline_histo_dots) ? 1 : 0;
			if( m==AcopConst.mode_polyline_cross )
				h.disDots=2;
			else if( m==AcopConst.mode_polyline_dots || m==AcopConst.mode_barline_dots || m==AcopConst.mode_histogram_dots ||
			  m==AcopConst.mode_histogram_rastoring_dots || m==AcopConst.mode_barline_histo_dots )
				h.disDots=1;
			else
				h.disDots=0;

			if( m==AcopConst.mode_polyline_dots || m==AcopConst.mode_polyline_cross )
				h.dismode=AcopConst.mode_polyline;
			else if( m==AcopConst.mode_barline_dots || h.disBarHisto!=0 ||
			  m==AcopConst.mode_barline_ganttplot || m==AcopConst.mode_barline_bit )
				h.dismode=AcopConst.mode_barline;
			else if( m==AcopConst.mode_histogram_dots )
				h.dismode=AcopConst.mode_histogram;
			else if( m==AcopConst.mode_histogram_rastoring_dots )
				h.dismode=AcopConst.mode_histogram_rastoring;
			else
				h.dismode=m;

			h.colorfilled=colorfilled;
			h.barlineColorFilled=barlineColorFilled;
			h.xext=m_xExtent;
			h.yext=m_yExtent;
		}

		/// <summary>
		/// Each scale with bestScale set takes the range of the shown traces' data (x for scale 0,
		/// y for scale 1 or, where bindSecondaryY is set, scale 2); the others show the user's range.
		/// </summary>
		void autoScale() {
			for(int s=0; s<sca.Length; ++s) {
				AcopScale sc=sca[s];
				double lo=double.MaxValue, hi=double.MinValue;
				if( sc.bestScale ) {
					foreach(AcopHisto h in histo) {
						if( h.displayON==0 || h.y==null || h.dismode==AcopConst.mode_textbox ||
						  (s>0 && (s==2)!=h.bindSecondaryY) )
							continue;
						double[] v= s==0 ? h.x : h.y;
						for(int i=0; i<h.npoints; ++i) {
							if( h.disable[i]!=0 || (sc.log!=0 && v[i]<=0) )
								continue;
							lo=Math.Min(lo, v[i]);
							hi=Math.Max(hi, v[i]);
						}
					}
				}
				if( lo>hi ) {
					lo=sc.usermin;
					hi=sc.usermax;
				}
				else if( hi-lo<AcopConst.zero_check ) {
					lo= sc.log!=0 ? lo/10 : lo-1;
					hi= sc.log!=0 ? hi*10 : hi+1;
				}
				sc.setDispscale(lo, hi);
				sc.scaleToGrid();
			}
		}

		/// <summary>
		/// Lays out the frame, then maps each shown trace to the screen and repaints.
		/// </summary>
		protected internal void prepareDraw() {
			Drawing.Rectangle r=ClientRectangle;
			aFrame.histRect=new Drawing.Rectangle(r.X+60, r.Y+10, Math.Max(r.Width-75, 2), Math.Max(r.Height-35, 2));
			histRoundRect=new Drawing.Rectangle(0, 0, aFrame.histRect.Width, 20);
			tagRect=aFrame.histRect;
			textArea.Bounds=aFrame.histRect;
			aFrame.getOxleftright(histo[m_histstart], sca[0]);
			int height=aFrame.histRect.Height;
			double zero=(height-(0-sca[1].min)/sca[1].dispSize*height);
			yzero=(int)Math.Max(0, Math.Min(height, zero));
			foreach(AcopHisto h in histo) {
				if( h.displayON==0 || (h.y==null && h.dismode!=AcopConst.mode_textbox) )
					continue;
				h.setExtent();
				h.mapScreen(-1);
			}
			Invalidate();
		}

		protected internal void repaintTagging() {
			Invalidate(tagRect);
		}

		/// <summary>
		/// Averages each new trace into the previous ones of its index: the first n traces equally,
		/// then each new one with weight 1/n, n being Averaging. Averaging 1 leaves the data as it is.
		/// </summary>
		protected internal void averagingScaling(double[] y, int start, int count, int hisIndex) {
			if( m_averaging<=1 )
				return;
			double[] avg=averageData[hisIndex];
			if( avg==null || avg.Length!=y.Length ) {
				avg=averageData[hisIndex]=new double[y.Length];
				averageCount[hisIndex]=0;
			}
			int n=Math.Min(++averageCount[hisIndex], m_averaging);
			for(int l=start; l<count; ++l) {
				int i= l<y.Length ? l : l-y.Length;
				avg[i]+=(y[i]-avg[i])/n;
				y[i]=avg[i];
			}
		}

		/// <summary>
		/// 0 clears the markers. Otherwise a trace without markers keeps its present points as
		/// marker points; with 2 the kept marker points are mapped again to the present scales.
		/// </summary>
		protected internal void setmarkerflag(int flag) {
			foreach(AcopHisto h in histo) {
				if( h.y==null )
					continue;
				if( flag==0 )
					h.markerFlag=0;
				else {
					h.marker_ary_cpy= h.markerFlag==0 ? 1 : (flag==2 ? 2 : h.marker_ary_cpy);
					h.markerFlag=1;
				}
			}
		}

		protected override void OnResize(EventArgs e) {
			base.OnResize(e);
			prepareDraw();
		}

		protected override void OnPaint(PaintEventArgs e) {
			base.OnPaint(e);
			Graphics g=e.Graphics;
			Drawing.Rectangle r=aFrame.histRect;
			using(Pen frame=new Pen(ForeColor))
				g.DrawRectangle(frame, r);
			drawGrid(g, r);
			g.TranslateTransform(r.X, r.Y);
			g.SetClip(new Drawing.Rectangle(0, 0, r.Width+1, r.Height+1));
			foreach(AcopHisto h in histo)
				h.drawhist(g);
			foreach(AcopAxis a in axis)
				a.drawAxis(g);
			g.ResetClip();
			g.ResetTransform();
		}

		/// <summary>Grid lines at the ticks of the x and y scales in their grid line colour, with the tick values.</summary>
		void drawGrid(Graphics g, Drawing.Rectangle r) {
			using(Drawing.Brush text=new Drawing.SolidBrush(ForeColor))
			for(int s=0; s<2; ++s) {
				AcopScale sc=sca[s];
				if( !(sc.tick_step>0) )
					continue;
				using(Pen p=AcopConst.createStroke(sc.gridLineColor, 1, AcopConst.PS_DOT))
				for(double t=sc.tick_min; t<=sc.tick_max+sc.tick_step*1e-6; t+=sc.tick_step) {
					string label=(sc.log!=0 ? Math.Pow(10, t) : t).ToString("G4");
					if( s==0 ) {
						int n=(int)((t-sc.min)/sc.dispSize*aFrame.dxwidth+aFrame.absxleft+0.01);
						g.DrawLine(p, n, r.Top, n, r.Bottom);
						g.DrawString(label, Font, text, n-10, r.Bottom+3);
					}
					else {
						int n=(int)(r.Bottom-(t-sc.min)/sc.dispSize*r.Height);
						g.DrawLine(p, r.Left, n, r.Right, n);
						g.DrawString(label, Font, text, 2, n-7);
					}
				}
			}
		}

		//---------------------------------------
		// settings
		/// <summary>One of the AcopConst.mode_* values; it applies to the traces loaded after it.</summary>
		public int DisplayMode { get { return displayMode; } set { displayMode=globalDisplayMode=value; } }
		/// <summary>0, an AcopConst.FFT_* transform, or a statistic or fit; it applies to the traces loaded after it.</summary>
		public int FFT { get { return fft; } set { fft=value; } }
		public double XShift { get { return _XShift; } set { _XShift=value; } }
		public double XScale { get { return _XScale; } set { _XScale=value; } }
		public double YShift { get { return _YShift; } set { _YShift=value; } }
		public double YScale { get { return _YScale; } set { _YScale=value; } }
		public bool Invert { get { return invert; } set { invert=value; } }
		public bool ScaleEnable { get { return scaleEnable; } set { scaleEnable=value; } }
		public bool ReferenceEnable { get { return referenceEnable; } set { referenceEnable=value; } }
		public int DrawWidth { get { return drawWidth; } set { drawWidth=value; } }
		public int DrawStyle { get { return drawStyle; } set { drawStyle=value; } }
		public bool ForceWidth { get { return forceWidth; } set { forceWidth=value; } }
		public bool Colorfilled { get { return colorfilled; } set { colorfilled=value; } }
		/// <summary>0 draws bar lines, a negative value fills below them, a positive one above.</summary>
		public int BarlineColorFilled { get { return barlineColorFilled; } set { barlineColorFilled=value; } }
		/// <summary>Width of a rectangle or circle in x units.</summary>
		public double XExtent { get { return m_xExtent; } set { m_xExtent=value; } }
		/// <summary>Height of a rectangle or circle in y units.</summary>
		public double YExtent { get { return m_yExtent; } set { m_yExtent=value; } }
		public double GanttBitDisplayBase { get { return ganttBitDisplayBase; } set { ganttBitDisplayBase=value; } }
		public double GanttBitDisplayHeight { get { return ganttBitDisplayHeight; } set { ganttBitDisplayHeight=value; } }
		public int BitDisplayMask { get { return bitDisplayMask; } set { bitDisplayMask=value; } }
		public bool ErrWindowOn { get { return errWindowOn; } set { errWindowOn=value; } }
		public double E_xmin { get { return e_xmin; } set { e_xmin=value; } }
		public double E_xmax { get { return e_xmax; } set { e_xmax=value; } }
		public double E_ymin { get { return e_ymin; } set { e_ymin=value; } }
		public double E_ymax { get { return e_ymax; } set { e_ymax=value; } }
		public Color ErrorColor { get { return m_errorColor; } set { m_errorColor=value; } }
		public bool WeightStatistics { get { return weightStatistics; } set { weightStatistics=value; } }
		public Color TagBackColor { get { return m_tagBackColor; } set { m_tagBackColor=value; } }
		public double LeadingEdgeXExtent { get { return _LeadingEdgeXExtent; } set { _LeadingEdgeXExtent=value; } }
		public double LeadingEdgeYExtent { get { return _LeadingEdgeYExtent; } set { _LeadingEdgeYExtent=value; } }

		// scales: 0 x, 1 y, 2 secondary y
		void setUserRange(int s, double min, double max) {
			sca[s].usermin=min;
			sca[s].usermax=max;
			sca[s].userSize=max-min;
			autoScale();
			prepareDraw();
		}
		void setScaleSwitch(int s, bool log, bool bestScale) {
			sca[s].log= log ? 1 : 0;
			sca[s].bestScale=bestScale;
			autoScale();
			prepareDraw();
		}
		public double XMin { get { return sca[0].usermin; } set { setUserRange(0, value, sca[0].usermax); } }
		public double XMax { get { return sca[0].usermax; } set { setUserRange(0, sca[0].usermin, value); } }
		public double YMin { get { return sca[1].usermin; } set { setUserRange(1, value, sca[1].usermax); } }
		public double YMax { get { return sca[1].usermax; } set { setUserRange(1, sca[1].usermin, value); } }
		public double SecondaryYMin { get { return sca[2].usermin; } set { setUserRange(2, value, sca[2].usermax); } }
		public double SecondaryYMax { get { return sca[2].usermax; } set { setUserRange(2, sca[2].usermin, value); } }
		public bool XLog { get { return sca[0].log!=0; } set { setScaleSwitch(0, value, sca[0].bestScale); } }
		public bool YLog { get { return sca[1].log!=0; } set { setScaleSwitch(1, value, sca[1].bestScale); } }
		public bool SecondaryYLog { get { return sca[2].log!=0; } set { setScaleSwitch(2, value, sca[2].bestScale); } }
		public bool XBestScale { get { return sca[0].bestScale; } set { setScaleSwitch(0, sca[0].log!=0, value); } }
		public bool YBestScale { get { return sca[1].bestScale; } set { setScaleSwitch(1, sca[1].log!=0, value); } }
		public bool SecondaryYBestScale { get { return sca[2].bestScale; } set { setScaleSwitch(2, sca[2].log!=0, value); } }
	}
}
