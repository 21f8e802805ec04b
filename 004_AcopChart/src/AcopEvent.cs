namespace AcopChart {
	using System;
	using Drawing = System.Drawing;
	using System.ComponentModel;

	/** This class is used to notify applications of events that happen
	 *  in the ActiveX control.
	 */
	public class AcopEvent {
		protected int event_type;
		protected int link_id;
		protected int link_error;
		protected int histo_index;
		protected Drawing.Point mouse_point;
		protected double mouseUserX, mouseUserY;
		protected double zoomX1, zoomY1, zoomX2, zoomY2;
		protected double secondaryYMin, secondaryYMax;

		/** The event type is for mouse move events. */
		public static readonly int ACOP_MOUSE_MOVE_EVENT=1;
		/** The event type is for mouse button events. */
		public static readonly int ACOP_MOUSE_CLICK_EVENT=2;
		/** The event type is for zoom case events. */
		public static readonly int ACOP_MOUSE_ZOOM_EVENT=3;
		/** The event type is for enter control events, when the mouse enters the
		 * bounds of the control.
		*/
		public static readonly int ACOP_MOUSE_ENTER_EVENT=4;
		/** The event type is for exit control events, when the mouse leaves the bounds
		 * of the control.
		 */
		public static readonly int ACOP_MOUSE_EXIT_EVENT=5;
		/** The event type is for double mouse-click events.*/
		public static readonly int ACOP_MOUSE_DCLICK_EVENT=6;
		/** The event type is for mouse button events. The mouse is pressed but not released. */
		public static readonly int ACOP_MOUSE_PRESSED_EVENT=7;

		/** Constructor.
		 * @param source The control sending the event.
		 * @param eventId Tells the type of event.
		 * @param linkId Identifies the client that was notified.
		 * @param error Tells if the link is working correctly.
		*/
		public AcopEvent(Object source, int eventId, int linkId, int error) {
			// Link event; the mouse and zoom fields stay at their defaults.
			event_type=eventId;
			link_id=linkId;
			link_error=error;
		}

		/** Constructor.
		 * @param source The control sending the event.
		 * @param eventId Tells the type of event.
		 * @param histIndex Tells the plotting index.
		 * @param x The mouse x position.
		 * @param y The mouse y position.
		 * @param userx The mouse x position in user coordinates.
		 * @param usery The mouse y position in user coordinates.
		*/
		public AcopEvent(Object source, int eventId, int histIndex, int x, int y, double userx, double usery) {
			// Mouse event; the link and zoom fields stay at their defaults.
			event_type=eventId;
			histo_index=histIndex;
			mouse_point=new Drawing.Point(x,y);
			mouseUserX=userx;
			mouseUserY=usery;
		}

		/** Constructor.
		 * @param source The control sending the event.
		 * @param eventId Tells the type of event.
		 * @param xMin The X scale minimum.
		 * @param yMin The Y scale minimum.
		 * @param xMax The X scale maximum.
		 * @param yMax The Y scale maximum.
		 * @param secondaryYMin The Secondary Y scale minimum.
		 * @param secondaryYMax The Secondary Y scale maximum.
		*/
		public AcopEvent(Object source, int eventId, double xMin, double yMin, double xMax, double yMax,
				    double secondaryYMin, double secondaryYMax) {
			// Zoom event carrying the new visible range of the primary and secondary scales.
			event_type=eventId;
			zoomX1=xMin;
			zoomY1=yMin;
			zoomX2=xMax;
			zoomY2=yMax;
			// Parameter names shadow the fields, so this. is required or the fields stay unset.
			this.secondaryYMax=secondaryYMax;
			this.secondaryYMin=secondaryYMin;
		}

		/** Returns a tag identifying the event type:
		 * <ul>
		 *	<li>ACOP_MOUSE_MOVE_EVENT == 1</li>
		 *	<li>ACOP_MOUSE_CLICK_EVENT == 2</li>
		 *	<li>ACOP_MOUSE_ZOOM_EVENT == 3</li>
		 *	<li>ACOP_MOUSE_ENTER_EVENT == 4</li>
		 *	<li>ACOP_MOUSE_EXIT_EVENT == 5</li>
		 *	<li>ACOP_MOUSE_DCLICK_EVENT == 6</li>
		 *	<li>ACOP_MOUSE_PRESSED_EVENT == 7</li>
		 * </ul>
		*/
		public int getEventType() { return event_type; }
		public int getLinkId() { return link_id; }
		public int getLinkError() { return link_error; }
		/// <summary>
		/// Only filled in by the mouse constructor; other event kinds return 0.
		/// </summary>
		[Description("Returns the array index of the primary plotted graph at the mouse position.")]
		public int getArrayIndex() { return histo_index; }
		public Drawing.Point getMousePoint() { return mouse_point; }
		public double getMousePositionX() { return mouseUserX; }
		public double getMousePositionY() { return mouseUserY; }
		public double getZoomXMin() { return zoomX1; }
		public double getZoomYMin() { return zoomY1; }
		public double getZoomXMax() { return zoomX2; }
		public double getZoomYMax() { return zoomY2; }
		public double getSecondaryYMax() { return secondaryYMax; }
		public double getSecondaryYMin() { return secondaryYMin; }
	}
}
