namespace AcopChart {
	using System;
	using System.Windows.Forms;
	using Drawing = System.Drawing;
	using Color = System.Drawing.Color;
	using Graphics = System.Drawing.Graphics;
	using Pen = System.Drawing.Pen;

	public delegate void AcopEventHandler(object sender, AcopEvent e);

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
		/// <summary>Shows the traces of the textbox mode.</summary>
		protected internal TextBox textArea;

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
		// zoom: the rectangle being dragged, in control coordinates
		protected Drawing.Point zoomStart;
		protected Drawing.Rectangle zoomRect;
		protected bool zooming;

		/// <summary>Mouse move, click, double click, press, enter and leave, and the zoom of a dragged rectangle.</summary>
		public event AcopEventHandler AcopMouseEvent;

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
			if( wrapAround && h.y!=null )
				h.getMaxWindow();
			autoScale();
			prepareDraw();
			return ret;
		}

		/// <summary>The trace of an index, for its statistics and its annotation and status points.</summary>
		public AcopHisto getHisto(int index) {
			return histo[index];
		}

		/// <summary>
		/// Appends to trace index (appendFlag) or replaces part of it: count values of yData (and
		/// xData, if given) from startIndex (-1: after the last appended point). Returns
		/// updateScreen's code: the last index written, or a negative error.
		/// </summary>
		public int updateScreen(int index, bool appendFlag, object yData, int count, int startIndex, object xData) {
			return histo[index].updateScreen(appendFlag, yData, count, startIndex, xData);
		}

		/// <summary>
		/// Copies what trace index draws (after shift, scale and transforms) into yArray and xArray
		/// (either may be null; xArray may be a string array for the x labels), count values (-1:
		/// all) from start. Returns the number copied, or a negative error.
		/// </summary>
		public int getDrawnData(int index, object yArray, object xArray, int count, int start) {
			return histo[index].getDrawnData(yArray, xArray, count, start, 0);
		}

		/// <summary>The data index of trace index at the x value.</summary>
		public int getHistoIndex(int index, double x) {
			return histo[index].getHistoIndex(x, 0);
		}

		/// <summary>
		/// Extra grid lines on axis index (0 vertical lines at x positions, 1 horizontal lines at y
		/// positions), with their colours, styles and widths; returns loadData's count of changes.
		/// </summary>
		public int loadAxis(int index, int size, object positions, Color[] colors, int[] styles, int[] widths) {
			int ret=axis[index].loadData(size, positions, colors, styles, widths);
			axis[index].axisON=true;
			Invalidate();
			return ret;
		}

		/// <summary>Draws trace index from now on in the keep pen (KeepWidth, KeepStyle, KeepColor).</summary>
		public void keephisto(int index) {
			histo[index].keephisto();
			Invalidate();
		}

		/// <summary>Back from a zoom to the scales the user set (or the data's, where bestScale is set).</summary>
		public void unzoom() {
			isZoomedFlag=false;
			autoScale();
			prepareDraw();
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
			if( m_marker==2 )
				setmarkerflag(2);
		}

		/// <summary>
		/// Lays out the frame, then maps each shown trace to the screen and repaints.
		/// </summary>
		protected internal void prepareDraw() {
			Drawing.Rectangle r=ClientRectangle;
			aFrame.histRect=new Drawing.Rectangle(r.X+60, r.Y+10, Math.Max(r.Width-75, 2), Math.Max(r.Height-35, 2));
			histRoundRect=new Drawing.Rectangle(0, 0, aFrame.histRect.Width, 20);
			tagRect=aFrame.histRect;
			aFrame.zoomIcon=new Drawing.Rectangle(aFrame.histRect.Right-aFrame.ZoomExtent/2-2, aFrame.histRect.Y+2,
				aFrame.ZoomExtent/2, aFrame.ZoomExtent/2);
			textArea.Bounds=aFrame.histRect;
			aFrame.getOxleftright(histo[m_histstart], sca[0]);
			int height=aFrame.histRect.Height;
			double zero=(height-(0-sca[1].min)/sca[1].dispSize*height);
			yzero=(int)Math.Max(0, Math.Min(height, zero));
			foreach(AcopHisto h in histo) {
				if( h.displayON==0 || (h.y==null && h.dismode!=AcopConst.mode_textbox) )
					continue;
				if( wrapAround && h.y!=null && sca[0].log==0 )
					h.setwrapindex();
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

		void raiseMouseEvent(int type, Drawing.Point point) {
			if( AcopMouseEvent==null )
				return;
			double[] user=new double[2];
			int index=histo[m_histstart].getMousePosition(point, user);
			AcopMouseEvent(this, new AcopEvent(this, type, index, point.X, point.Y, user[0], user[1]));
		}

		protected override void OnMouseMove(MouseEventArgs e) {
			base.OnMouseMove(e);
			if( zooming ) {
				zoomRect=Drawing.Rectangle.FromLTRB(Math.Min(zoomStart.X, e.X), Math.Min(zoomStart.Y, e.Y),
					Math.Max(zoomStart.X, e.X), Math.Max(zoomStart.Y, e.Y));
				Invalidate();
			}
			raiseMouseEvent(AcopEvent.ACOP_MOUSE_MOVE_EVENT, e.Location);
		}

		protected override void OnMouseDown(MouseEventArgs e) {
			base.OnMouseDown(e);
			if( e.Button==MouseButtons.Left && aFrame.histRect.Contains(e.Location) && !(isZoomedFlag && aFrame.zoomIcon.Contains(e.Location)) ) {
				zooming=true;
				zoomStart=e.Location;
				zoomRect=new Drawing.Rectangle(e.Location, Drawing.Size.Empty);
			}
			raiseMouseEvent(AcopEvent.ACOP_MOUSE_PRESSED_EVENT, e.Location);
		}

		/// <summary>A dragged rectangle of at least 3 by 3 pixels becomes the display range of all three scales.</summary>
		protected override void OnMouseUp(MouseEventArgs e) {
			base.OnMouseUp(e);
			if( !zooming )
				return;
			zooming=false;
			Drawing.Rectangle r=Drawing.Rectangle.Intersect(zoomRect, aFrame.histRect);
			Invalidate();
			if( r.Width<3 || r.Height<3 )
				return;
			double[] low=new double[2], high=new double[2];
			histo[m_histstart].getMousePosition(new Drawing.Point(r.Left, r.Bottom), low);
			histo[m_histstart].getMousePosition(new Drawing.Point(r.Right, r.Top), high);
			double y2low=sca[2].min+sca[2].dispSize*(aFrame.histRect.Bottom-r.Bottom)/aFrame.histRect.Height;
			double y2high=sca[2].min+sca[2].dispSize*(aFrame.histRect.Bottom-r.Top)/aFrame.histRect.Height;
			if( sca[2].log!=0 ) {
				y2low=Math.Pow(10, y2low);
				y2high=Math.Pow(10, y2high);
			}
			sca[0].setDispscale(low[0], high[0]);
			sca[1].setDispscale(low[1], high[1]);
			sca[2].setDispscale(y2low, y2high);
			for(int s=0; s<sca.Length; ++s) {
				bool best=sca[s].bestScale;
				sca[s].bestScale=false;
				sca[s].scaleToGrid();
				sca[s].bestScale=best;
			}
			isZoomedFlag=true;
			if( m_marker==2 )
				setmarkerflag(2);
			prepareDraw();
			if( AcopMouseEvent!=null )
				AcopMouseEvent(this, new AcopEvent(this, AcopEvent.ACOP_MOUSE_ZOOM_EVENT, low[0], low[1], high[0], high[1], y2low, y2high));
		}

		protected override void OnMouseClick(MouseEventArgs e) {
			base.OnMouseClick(e);
			if( isZoomedFlag && aFrame.zoomIcon.Contains(e.Location) )
				unzoom();
			raiseMouseEvent(AcopEvent.ACOP_MOUSE_CLICK_EVENT, e.Location);
		}

		protected override void OnMouseDoubleClick(MouseEventArgs e) {
			base.OnMouseDoubleClick(e);
			raiseMouseEvent(AcopEvent.ACOP_MOUSE_DCLICK_EVENT, e.Location);
		}

		protected override void OnMouseEnter(EventArgs e) {
			base.OnMouseEnter(e);
			raiseMouseEvent(AcopEvent.ACOP_MOUSE_ENTER_EVENT, PointToClient(MousePosition));
		}

		protected override void OnMouseLeave(EventArgs e) {
			base.OnMouseLeave(e);
			raiseMouseEvent(AcopEvent.ACOP_MOUSE_EXIT_EVENT, PointToClient(MousePosition));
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
			using(Pen zoomPen=new Pen(ForeColor)) {
				if( zooming )
					g.DrawRectangle(zoomPen, zoomRect);
				// The zoom icon: a click on it goes back to the user's scales.
				if( isZoomedFlag ) {
					Drawing.Rectangle z=aFrame.zoomIcon;
					g.DrawRectangle(zoomPen, z);
					g.DrawLine(zoomPen, z.Left+3, z.Top+z.Height/2, z.Right-3, z.Top+z.Height/2);
				}
			}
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

		public int KeepWidth { get { return keepWidth; } set { keepWidth=value; } }
		public int KeepStyle { get { return keepStyle; } set { keepStyle=value; } }
		public Color KeepColor { get { return keepColor; } set { keepColor=value; } }
		/// <summary>The number of successive traces averaged; 1 leaves the data as it is.</summary>
		public int Averaging { get { return m_averaging; } set { m_averaging=value; } }
		public Color LeadingEdgeColor { get { return _LeadingEdgeColor; } set { _LeadingEdgeColor=value; } }
		/// <summary>Points left empty ahead of the newest one while appending.</summary>
		public int LeadingEdgeGapSize { get { return _LeadingEdgeGapSize; } set { _LeadingEdgeGapSize=value; } }
		/// <summary>0 no leading edge, 1 a horizontal line, 2 a vertical one, 3 both.</summary>
		public int LeadingEdgeMode { get { return _LeadingEdgeMode; } set { _LeadingEdgeMode=value; } }
		/// <summary>0 shifts the trace left when appending past the buffer's end, otherwise it wraps to the start.</summary>
		public int LeadingEdgeMotion { get { return _LeadingEdgeMotion; } set { _LeadingEdgeMotion=value; } }
		public int LeadingEdgeStyle { get { return _LeadingEdgeStyle; } set { _LeadingEdgeStyle=value; } }
		public int LeadingEdgeWidth { get { return _LeadingEdgeWidth; } set { _LeadingEdgeWidth=value; } }
		/// <summary>0 no marker, 1 marks the present points, 2 keeps the present points as marks.</summary>
		public int Marker { get { return m_marker; } set { m_marker=value; setmarkerflag(value); prepareDraw(); } }
		public Color MarkerColor { get { return m_markerColor; } set { m_markerColor=value; } }
		/// <summary>0 a short line of the trace's width, otherwise 1 horizontal, 2 vertical, 3 both over the extents.</summary>
		public int MarkerMode { get { return m_markerMode; } set { m_markerMode=value; } }
		public int MarkerStyle { get { return m_markerStyle; } set { m_markerStyle=value; } }
		public int MarkerWidth { get { return m_markerWidth; } set { m_markerWidth=value; } }
		public double MarkerXExtent { get { return m_markerXExtent; } set { m_markerXExtent=value; } }
		public double MarkerYExtent { get { return m_markerYExtent; } set { m_markerYExtent=value; } }
		public bool Tagging { get { return m_tagging; } set { m_tagging=value; Invalidate(); } }
		public Color TagColor { get { return m_tagColor; } set { m_tagColor=value; } }
		/// <summary>The colour of each point of a histogram, dots, rectangle, circle or annotation trace, while Tagging is set.</summary>
		public Color[] PTagColorArray { get { return pTagColorArray; } set { pTagColorArray=value; nElement= value==null ? 0 : value.Length; } }
		public bool WrapAround { get { return wrapAround; } set { wrapAround=value; } }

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
