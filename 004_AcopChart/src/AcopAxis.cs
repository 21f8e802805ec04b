/*
 * Draws straight reference lines across the plot area: vertical lines when the axis index is 0,
 * horizontal lines otherwise. loadData sizes and fills parallel per-line arrays of position,
 * color, width and dash style, and rebuilds the pen for the first line when its style changes.
 * drawAxis then walks the lines, maps each position through the scale in acop.sca, and creates a
 * pen for an index only when its attributes differ from the last pen used. The fields strokeWidth,
 * strokeStyle, lastColor and penIndex cache that last pen.
 */
namespace AcopChart {
	using System;
	using Color = System.Drawing.Color;
	using Graphics = System.Drawing.Graphics;
	using Pen = System.Drawing.Pen;

	public class AcopAxis {
		protected int axisIndex;
		protected int npoints;
		protected internal bool axisON;
		protected double[] Position;
		protected Color[] penColor;
		protected int[] penWidth;
		protected int[] penStyle;
		protected Pen[] axisStroke;
		int strokeWidth,strokeStyle;
		int penIndex;
		Color lastColor;
		Acop acop;

		public AcopAxis(Acop acop, int index) {
			this.acop=acop;
			npoints=0; axisON=false;
			axisIndex=index;
		}
		
		/// <summary>
		/// Returns a count of what was applied: one if the arrays were regrown, plus one for each
		/// non-empty input array. Arrays only grow, so a smaller size keeps the existing entries,
		/// and inputs longer than npoints are cut to npoints entries.
		/// </summary>
		protected internal int loadData(int size, object PositionArray, Color[] ColorArray, int[] StyleArray, int[] WidthArray) {
			int i,n;
			int flag=0, chgflag=0;

			if( npoints<size ) {
				flag++;
				npoints=size;
				Position=new double[npoints];
				penColor=new Color[npoints];
				penWidth=new int[npoints];
				penStyle=new int[npoints];
				axisStroke=new Pen[npoints];

				for(i=0; i<npoints; ++i) {
					penColor[i]=acop.sca[0].gridLineColor;
					Position[i]=0;
					penWidth[i]=1;
					penStyle[i]=AcopConst.PS_DOT;
				}
				
				chgflag++;
			}
						
			n=AcopHisto.getArrayLength(PositionArray);
			if( n>0 ) {
				flag++;
				if( npoints<n ) n=npoints;
		
				AcopHisto.copyArray(Position, PositionArray, 0, n, n, 1);
			}
			
			n=AcopHisto.getArrayLength(ColorArray);
			if( n>0 ) {
				flag++;
				// Only the first entry is compared because only pen 0 is rebuilt here; drawAxis
				// builds the other pens when it reaches them.
				if( penColor[0]!=ColorArray[0] )
					chgflag++;
				if( npoints<n ) n=npoints;
		
				for(i=0; i<n; ++i)
					penColor[i]=ColorArray[i];
			}
			
			n=AcopHisto.getArrayLength(StyleArray);
			if( n>0 ) {
				flag++;
				if( penStyle[0]!=StyleArray[0] )
					chgflag++;
				if( npoints<n ) n=npoints;
		
				for(i=0; i<n; ++i) {
					penStyle[i]=StyleArray[i];
				}
			}
			
			n=AcopHisto.getArrayLength(WidthArray);
			if( n>0 ) {
				flag++;
				if( penWidth[0]!=WidthArray[0] )
					chgflag++;
				if( npoints<n ) n=npoints;
		
				for(i=0; i<n; ++i) {
					penWidth[i]=WidthArray[i];
				}
			}

			if( chgflag!=0 )
				getStroke(0, true);
			
			return flag;
		}

		void getStroke(int i, bool create) {
			strokeWidth=penWidth[i];
			strokeStyle=penStyle[i];
			lastColor=penColor[i];
			penIndex=i;
			
			if( create ) {
				axisStroke[i]?.Dispose();
				axisStroke[i]=AcopConst.createStroke(lastColor, strokeWidth, strokeStyle);
			}
		}

		protected internal void drawAxis(Graphics g) {
			if( !axisON || npoints<=0 )
				return;

			int n;
			double position;
			getStroke(0,false);
			for(int k=0; k<npoints; ++k) {
				// On a log scale the value becomes its base-10 logarithm, so min and max are
				// compared in decades, and log_check keeps zero or negative values finite.
				position=acop.sca[axisIndex].log!=0 ?
				  Math.Log(AcopConst.log_check(Position[k]))/Math.Log(10.0) : Position[k];
				
				if( position<acop.sca[axisIndex].min || position>acop.sca[axisIndex].max )
					continue;
				
				// Consecutive lines with the same width, style and color reuse the pen of the
				// earlier index instead of building a new one.
				if( strokeWidth!=penWidth[k] || strokeStyle!=penStyle[k] ||
				    lastColor!=penColor[k])
					getStroke(k,true);
				
				if( axisIndex==0 ) {
					// Maps the position linearly into the frame span; for example, min 0, dispSize
					// 10, dxwidth 200, xleft 0 and position 2.5 give 50.01, which truncates to
					// pixel 50.
					n=(int)((position-acop.sca[axisIndex].min)/acop.sca[axisIndex].dispSize*
					  acop.aFrame.dxwidth+acop.aFrame.xleft+0.01);
					g.DrawLine(axisStroke[penIndex], n,acop.aFrame.histRect.Height,
						n,0);
				}
				else {
					// Pixel rows grow downward, so a position equal to min lands on the bottom
					// row, histRect.Height.
					n=(int)(acop.aFrame.histRect.Height-
					  (position-acop.sca[axisIndex].min)/acop.sca[axisIndex].dispSize*
					  acop.aFrame.histRect.Height);
					g.DrawLine(axisStroke[penIndex], acop.aFrame.xleft,n,
						acop.aFrame.xleft+acop.aFrame.dxwidth,n);
				}
			}
		}
	}
}
