using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using AddFlow.Internals;

namespace Norritia.WPF.Flow
{
	/// <summary>
	/// Abstract base for items that show text and an image inside a geometry, and that can be
	/// moved, resized, rotated and edited in place.
	/// </summary>
	public abstract class ContentItem : Item, IMoveable, ISizeable, IRotatable
	{
		#region Data.

		private TextPosition textPosition = TextPosition.CenterMiddle;
		private ImagePosition imagePosition = ImagePosition.CenterMiddle;
		private Thickness imageMargin = new Thickness(0);
		private Thickness textMargin = new Thickness(0);
		private TextTrimming textTrimming;

		private Geometry geometry;
		private ImageSource image;

		private bool isEditing;
		private Rect startBounds;

		private bool isXMoveable;
		private bool isYMoveable;
		private bool isXSizeable;
		private bool isYSizeable;
		private bool isEditable;
		private bool isRotatable;
		private bool isClipContent;

		private bool isImageSizeFitContentArea;

		internal NodeAdorner adorner;

		#endregion

		#region Constructor.

		protected ContentItem() 
		{
		}

		#endregion

		#region Properties.

		public abstract Point Location
		{
			get;
			set;
		}

		public abstract Size Size
		{
			get;
			set;
		}

		public abstract double RotationAngle
		{
			get;
			set;
		}

		/// <summary>
		/// Returns or sets the geometry of this shape.
		/// </summary>
		[Description("Returns/sets the geometry of the ContentItem object")]
		[Category("Appearance")]
		[Browsable(false)]
		[DefaultValue(null)]
		public Geometry Geometry
		{
			get { return geometry; }
			set { geometry = value; }
		}

		/// <summary>
		/// Returns or sets the content image.
		/// </summary>
		[Description("Returns/sets the image displayed in the ContentItem object")]
		[Browsable(false)]
		[DefaultValue(null)]
		[Category("Appearance")]
		public ImageSource Image
		{
			get { return image; }
			set { image = value; }
		}

		/// <summary>
		/// Returns or sets whether this shape is in editing mode.
		/// </summary>
		public bool IsEditing
		{
			get { return isEditing; }
			set { isEditing = value; }
		}

		/// <summary>
		/// Returns or sets the start bounds.
		/// </summary>
		internal Rect StartBounds
		{
			get { return startBounds; }
			set { startBounds = value; }
		}

		/// <summary>
		/// Sets/gets the text trimming.
		/// </summary>
		[Description("Returns/sets the string trimming of the text in the node")]
		[DefaultValue(TextTrimming.None)]
		[Category("Appearance")]
		public TextTrimming TextTrimming
		{
			get { return textTrimming; }
			set 
			{
				if (textTrimming != value)
				{
					textTrimming = value;
					Refresh();
				}
			}
		}

		/// <summary>
		/// Sets/gets the text position.
		/// </summary>
		[Category("Appearance")]
		[Description("Returns/sets the position style of the text of the node")]
		[DefaultValue(TextPosition.CenterMiddle)]
		public TextPosition TextPosition
		{
			get { return textPosition; }
			set 
			{ 
				if (textPosition != value) 
				{
					textPosition = value;
					Refresh();
				}
			}
		}

		/// <summary>
		/// Sets/gets the image position.
		/// </summary>
		[Category("Appearance")]
		[Description("Returns/sets the picture position in the node")]
		[DefaultValue(ImagePosition.CenterMiddle)]
		public ImagePosition ImagePosition
		{
			get { return imagePosition; }
			set 
			{
				if (imagePosition != value) 
				{
					imagePosition = value;
					Refresh();
				}
			}
		}

		/// <summary>
		/// Sets/gets the image margin of this label.
		/// </summary>
		[Category("Appearance")]
		[Description("Returns/sets the size of the margins for the image of the node")]
		public Thickness ImageMargin
		{
			get { return imageMargin; }
			set 
			{
				if (imageMargin != value) 
				{
					imageMargin = value;
					Refresh();
				}
			}
		}
		public bool ShouldSerializeImageMargin()
		{
			// Margins are serialized only when they differ from the control's node model, or from
			// zero when the item belongs to no control.
			if (AddFlow == null)
				return ImageMargin != new Thickness(0);
			else 
				return ImageMargin != AddFlow.NodeModel.ImageMargin;
		}

		/// <summary>
		/// Sets/gets the text margin of this label.
		/// </summary>
		[Category("Appearance")]
		[Description("Returns/sets the size of the margins for the text of the node")]
		public Thickness TextMargin
		{
			get { return textMargin; }
			set 
			{
				if (textMargin != value) 
				{
					textMargin = value;
					Refresh();
				}
			}
		}
		public bool ShouldSerializeTextMargin()
		{
			// Same rule as ShouldSerializeImageMargin, applied to the text margin.
			if (AddFlow == null)
				return TextMargin != new Thickness(0);
			else 
				return TextMargin != AddFlow.NodeModel.TextMargin;
		}

		/// <summary>
		/// Determines whether contentItem object can be horizontally moved or not
		/// </summary>
		[Category("Behavior")]
		[Description("Determines whether the contentItem object can be horizontally moved or not")]
		[DefaultValue(true)]
		public bool IsXMoveable
		{
			get { return isXMoveable; }
			set { isXMoveable = value; }
		}

		/// <summary>
		/// Determines whether contentItem object can be vertically moved or not
		/// </summary>
		[DefaultValue(true)]
		[Description("Determines whether the contentItem object can be vertically moved or not")]
		[Category("Behavior")]
		public bool IsYMoveable
		{
			get { return isYMoveable; }
			set { isYMoveable = value; }
		}

		/// <summary>
		/// Determines whether contentItem object can be horizontally resized or not
		/// </summary>
		[Category("Behavior")]
		[Description("Determines whether the contentItem object can be horizontally resized or not")]
		[DefaultValue(true)]
		public bool IsXSizeable
		{
			get { return isXSizeable; }
			set { isXSizeable = value; }
		}

		/// <summary>
		/// Determines whether contentItem object can be vertically resized or not
		/// </summary>
		[DefaultValue(true)]
		[Category("Behavior")]
		[Description("Determines whether the contentItem object can be vertically resized or not")]
		public bool IsYSizeable
		{
			get { return isYSizeable; }
			set { isYSizeable = value; }
		}

		/// <summary>
		/// Determines whether contentItem object can be in-place edited or not
		/// </summary>
		[Description("Determines whether the text of contentItem object can be edited or not")]
		[Category("Behavior")]
		[DefaultValue(true)]
		public bool IsEditable
		{
			get { return isEditable; }
			set { isEditable = value; }
		}

		/// <summary>
		/// Determines whether contentItem object can be rotated or not
		/// </summary>
		[Description("Determines whether the contentItem object can be vertically rotated or not")]
		[Category("Behavior")]
		[DefaultValue(true)]
		public bool IsRotatable
		{
			get { return isRotatable; }
			set { isRotatable = value; }
		}

		/// <summary>
		/// Determines whether contentItem object can be clipped or not.
		/// </summary>
		[Description("Determines whether the content of the contentItem object is clipped or not")]
		[DefaultValue(true)]
		[Category("Behavior")]
		public bool IsClipContent
		{
			get { return isClipContent; }
			set { isClipContent = value; }
		}

		/// <summary>
		/// Determines whether the image related to contentItem object fits to the content area or not.
		/// </summary>
		public bool IsImageSizeFitContentArea
		{
			get { return isImageSizeFitContentArea; }
			set { isImageSizeFitContentArea = value; }
		}
		#endregion

		#region Operations.

		public void BeginEdit()
		{
			if (AddFlow == null || AddFlow.inPlaceEditor == null) 
				return;
			// Only one item can be edited in place at a time across the control.
			if (AddFlow.IsInPlaceEditing)
				return;

			// The edit is abandoned when the confirmation reports that it was cancelled.
			bool isCanceled = AddFlow.ConfirmBeforeEdit(this);
			if (isCanceled)
				return;

			// Both flags are set before the editor starts, so that EndEdit and CancelEdit see the
			// item as being edited.
			IsEditing = true;
			AddFlow.IsInPlaceEditing = true;
			AddFlow.inPlaceEditor.BeginInPlaceEditOfNode(this);
		}

		/// <summary>
		/// Properly terminates the inplace edit of this control and updates the results into model.
		/// </summary>
		public void EndEdit()
		{
			if (AddFlow == null || AddFlow.inPlaceEditor == null) 
				return;
			if (!IsEditing)
				return;

			// The flags are cleared before the editor is told to finish.
			AddFlow.IsInPlaceEditing = false;
			IsEditing = false;
			AddFlow.inPlaceEditor.EndInPlaceEditOfNode();
		}

		public void CancelEdit()
		{
			if (AddFlow == null || AddFlow.inPlaceEditor == null) 
				return;
			if (!IsEditing)
				return;

			AddFlow.IsInPlaceEditing = false;
			IsEditing = false;
			AddFlow.inPlaceEditor.EndInPlaceEditOfNode();
		}
		#endregion

		#region Framework Implementation.

		/// <summary>
		/// Builds the geometry of the content area within the given bounds.
		/// </summary>
		internal abstract Geometry CreateContentGeometry(Geometry geometry, Rect rcBounds);

		/// <summary>
		/// Overriden.
		/// </summary>
		internal override void AttachAdorner(AddFlow flow)
		{
			// attaches the adorners.
			if (adorner == null) 
			{
				// An adorner is created only when the control has an adorner layer. Otherwise the
				// item stays without handles, and a later call tries again.
				AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(flow);
				if (adornerLayer != null)
				{
					adorner = new NodeAdorner(flow, this);
					adornerLayer.Add(adorner);
				}
			}
		}

		/// <summary>
		/// Overriden.
		/// </summary>
		internal override void DetachAdorner(AddFlow flow)
		{
			// detaches the adorners.
			if (adorner != null) 
			{
				if (flow != null)
				{
					AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(flow);
					if (adornerLayer != null)
					{
						// The reference is cleared only after a successful removal. If there is no
						// layer, the adorner is kept for another detach attempt.
						adornerLayer.Remove(adorner);
						adorner = null;
					}
				}
			}
		}

		/// <summary>
		/// Overriden; Draws this object.
		/// </summary>
		internal override void Render()
		{
			// Nothing is drawn until the item belongs to a control.
			if (AddFlow == null)
				return;

			if (Visual == null)
				Visual = new DrawingVisual();

			Rect rcBounds = Bounds;
			Geometry geometry = CreateContentGeometry(Geometry, rcBounds);

			DrawingContext context = Visual.RenderOpen();

			// push rotation, if required.
			Point ptCenter = GeometryPointExtractor.GetCenter(rcBounds);
			// Rotation is about the centre of the bounds. Outline and content are drawn in
			// unrotated coordinates, and this transform turns them together.
			RotateTransform rotation = new RotateTransform(RotationAngle, ptCenter.X, ptCenter.Y);
			context.PushTransform(rotation);

			// The outline is drawn before the clip is pushed, so that the stroke is not clipped by
			// the same geometry.
			DrawOutline(context, rcBounds, geometry);

			// push clip according to the content management.
			if (IsClipContent)
			{
				context.PushClip(geometry);
				DrawContent(context, rcBounds);
				context.Pop();
			}
			else
			{
				DrawContent(context, rcBounds);
			}

			// rotation
			context.Pop();

			context.Close();
		}

		/// <summary>
		/// Draws this object.
		/// </summary>
		internal void DrawOutline(DrawingContext context, Rect rcBounds, Geometry geoBounds)
		{
			Pen pen = new Pen(Stroke, StrokeThickness);
			pen.DashStyle = DashStyle;
			// The pen is frozen because it is built anew for each render and never changed
			// afterwards.
			pen.Freeze();

			// draw contour.
			context.DrawGeometry(Fill, pen, geoBounds);
		}

		/// <summary>
		/// Draws only the content part of this shape.
		/// </summary>
		private void DrawContent(DrawingContext context, Rect rcBounds)
		{
			string strText = Text;
			ImageSource imgSrc = Image;

			// Nothing is drawn when there is neither text nor image. A null Text does not satisfy
			// this test and continues to the checks below.
			if (strText == string.Empty && imgSrc == null)
				return;

			// calcurate canvas on which content part is going to be drawn. 
			Rect rcCanvasAll = rcBounds;
			// Content is kept inside the stroke, which is centred on the outline, so half of its
			// thickness lies inside the bounds.
			rcCanvasAll.Inflate(-StrokeThickness / 2.0, -StrokeThickness / 2.0);

			if (imgSrc != null)
			{
				// calcurate canvas on which image part is going to be drawn. 
				Rect rcCanvasImage = rcCanvasAll;
				rcCanvasImage.X += ImageMargin.Left;
				rcCanvasImage.Y += ImageMargin.Top;
				// Margins larger than the canvas collapse the image canvas to zero size rather
				// than a negative one.
				rcCanvasImage.Width = Math.Max(0, rcCanvasImage.Width - ImageMargin.Left - ImageMargin.Right);
				rcCanvasImage.Height = Math.Max(0, rcCanvasImage.Height - ImageMargin.Top - ImageMargin.Bottom);

				// draw image.
				Rect rcDrawnImage = IsImageSizeFitContentArea ? rcCanvasImage : GetImageBounds(rcCanvasImage, imgSrc);
				if (rcDrawnImage.Width > 0 && rcDrawnImage.Height > 0) 
				{
					// The image is clipped to the area inside the stroke, not to the margin
					// canvas. A positioned image larger than its canvas can therefore spill into
					// the margins but never over the outline.
					RectangleGeometry clipGeometry = new RectangleGeometry(rcCanvasAll);
					context.PushClip(clipGeometry);
					context.DrawImage(imgSrc, rcDrawnImage); 
					context.Pop();
				}
			}

			// draw text.
			if (!string.IsNullOrEmpty(strText))
			{
				Rect rcCanvasText = rcCanvasAll;
				rcCanvasText.X += TextMargin.Left;
				rcCanvasText.Y += TextMargin.Top;
				rcCanvasText.Width = Math.Max(0, rcCanvasText.Width - TextMargin.Left - TextMargin.Right);
				rcCanvasText.Height = Math.Max(0, rcCanvasText.Height - TextMargin.Top - TextMargin.Bottom);

				// measuring.
				FormattedText formattedText = CreateFormattedText(Text, rcCanvasText);
				Rect rcTextMaxPosition = GetTextBounds(rcCanvasText, Text, formattedText);

				// draw text.
				if (rcTextMaxPosition.Width > 0 && rcTextMaxPosition.Height > 0) 
					context.DrawText(formattedText, rcTextMaxPosition.TopLeft);
			}
		}

		/// <summary>
		/// The image is drawn at its own Width and Height, positioned within the canvas according
		/// to ImagePosition. It may extend past the canvas; the caller clips it to the content
		/// area.
		/// </summary>
		internal Rect GetImageBounds(Rect rcCanvas, ImageSource imageSource)
		{
			Rect rcImage = rcCanvas;
			rcImage.Width = imageSource.Width;
			rcImage.Height = imageSource.Height;

			switch (ImagePosition)
			{
				case ImagePosition.LeftTop : 
				{
					break;
				}
				case ImagePosition.LeftMiddle : 
				{
					// Centring vertically: canvas height 100 and image height 40 move Y down by
					// 30. An image taller than the canvas gets a negative offset and overflows
					// both edges equally.
					rcImage.Y += rcCanvas.Height / 2 - rcImage.Height / 2;
					break;
				}
				case ImagePosition.LeftBottom : 
				{
					rcImage.Y += rcCanvas.Height - rcImage.Height;
					break;
				}
				case ImagePosition.RightTop : 
				{
					rcImage.X += rcCanvas.Width - rcImage.Width;
					break;
				}
				case ImagePosition.RightMiddle : 
				{
					rcImage.X += rcCanvas.Width - rcImage.Width;
					rcImage.Y += rcCanvas.Height / 2 - rcImage.Height / 2;
					break;
				}
				case ImagePosition.RightBottom : 
				{
					rcImage.X += rcCanvas.Width - rcImage.Width;
					rcImage.Y += rcCanvas.Height - rcImage.Height;
					break;
				}
				case ImagePosition.CenterTop :
				{
					rcImage.X += rcCanvas.Width / 2 - rcImage.Width / 2;
					break;
				}
				case ImagePosition.CenterMiddle : 
				{
					rcImage.X += rcCanvas.Width / 2 - rcImage.Width / 2;
					rcImage.Y += rcCanvas.Height / 2 - rcImage.Height / 2;
					break;
				}
				case ImagePosition.CenterBottom : 
				{
					rcImage.X += rcCanvas.Width / 2 - rcImage.Width / 2;
					rcImage.Y += rcCanvas.Height - rcImage.Height;
					break;
				}
			}

			return rcImage;
		}

		internal Rect GetTextBounds(Rect rcCanvas, string strText, FormattedText formattedText)
		{
			Rect rcText = rcCanvas;

			switch (TextPosition)
			{
				case TextPosition.LeftTop : 
				{
					break;
				}
				// Horizontal placement is not handled here. It comes from the TextAlignment set in
				// CreateFormattedText, which works within the full canvas width.
				case TextPosition.LeftMiddle : 
				case TextPosition.RightMiddle : 
				case TextPosition.CenterMiddle : 
				{
					// The text block is centred vertically. It is never moved above the canvas
					// top, so when the text is taller than the canvas it is anchored at the top
					// instead. For example, Top 0, Bottom 100 and text height 40 give Y = 30.
					rcText.Y = Math.Max((rcText.Top + rcText.Bottom - formattedText.Height) / 2, rcText.Top);
					rcText.Height = formattedText.Height;

					break;
				}
				case TextPosition.LeftBottom : 
				case TextPosition.RightBottom : 
				case TextPosition.CenterBottom : 
				{
					// The text is placed against the bottom, but never above the canvas top.
					rcText.Y = Math.Max(rcText.Bottom - formattedText.Height, rcText.Top);
					rcText.Height = formattedText.Height;
					break;
				}
			}		
	
			return rcText;
		}

		internal FormattedText CreateFormattedText(string strText, Rect rcCanvas)
		{
			Typeface typeFace = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);

			// make formatted text.
			FormattedText formattedText = new FormattedText(strText,
				System.Globalization.CultureInfo.InvariantCulture,
				FlowDirection.LeftToRight,
				typeFace,
				FontSize,
				Foreground);

			// The trimming only takes effect together with the MaxTextWidth and MaxTextHeight
			// limits set below.
			formattedText.Trimming = TextTrimming;

			// extract the decoration setting from the font setting.
			if (FontUnderline || FontStrikethrough)
			{
				TextDecorationCollection td = new TextDecorationCollection();
				if (FontUnderline)
					td.Add(TextDecorations.Underline);
				if (FontStrikethrough)
					td.Add(TextDecorations.Strikethrough);
				formattedText.SetTextDecorations(td);
			}

			switch (TextPosition)
			{
				case TextPosition.LeftTop : 
				case TextPosition.LeftMiddle : 
				case TextPosition.LeftBottom : 
				{
					formattedText.TextAlignment = System.Windows.TextAlignment.Left;
					break;
				}
				case TextPosition.CenterTop : 
				case TextPosition.CenterMiddle : 
				case TextPosition.CenterBottom : 
				{
					formattedText.TextAlignment = System.Windows.TextAlignment.Center;
					break;
				}
				case TextPosition.RightTop : 
				case TextPosition.RightMiddle : 
				case TextPosition.RightBottom : 
				{
					formattedText.TextAlignment = System.Windows.TextAlignment.Right;
					break;
				}
			}

			// Both limits are kept at 1 or more, because FormattedText rejects a zero limit. A
			// zero limit would otherwise occur once the margins use up the whole canvas.
			formattedText.MaxTextWidth = Math.Max(1, rcCanvas.Width);
			formattedText.MaxTextHeight = Math.Max(1, rcCanvas.Height);

			return formattedText;
		}

		/// <summary>
		/// This has no effect until an adorner has been attached.
		/// </summary>
		internal void ShowHandles()
		{
			if (adorner != null)
				adorner.ShowAdorner();
		}

		internal void HideHandles()
		{
			if (adorner != null)
				adorner.HideAdorner();
		}

		/// <summary>
		/// Docks the captions inside this item.
		/// </summary>
		internal void ArrangeCaptions()
		{
			if (AddFlow == null)
				return;

			// Undo recording is turned off while the captions are repositioned, so that the layout
			// pass does not add undo entries. The previous flag is saved and restored afterwards,
			// so any outer setting is kept.
			bool isSkipUndo = AddFlow.TaskManager.SkipUndo;
			AddFlow.TaskManager.SkipUndo = true;

			double nLefts = 0;
			double nRights = 0;
			double nTopes = 0;
			double nBottoms = 0;

			double nSW = StrokeThickness;

			// Captions are laid out inside the stroke, half a stroke width in from each edge. For
			// example, Location (10,10), Size 100x50 and stroke 2 give an inner area at (11,11) of
			// size 98x48.
			double nX = this.Location.X + nSW / 2;
			double nY = this.Location.Y + nSW / 2;
			double nWidth = this.Size.Width - nSW;
			double nHeight = this.Size.Height - nSW;

			// Captions are docked in collection order, and each one narrows the space left for
			// later ones. For example, a Top caption 20 high in an inner area 100 high leaves a
			// Left caption only 80 of height, starting 20 lower. Reordering Captions changes the
			// layout.
			foreach (Caption caption in Captions)
			{
				if (caption.Dock != DockStyle.None)
				{
					double nCW = caption.Size.Width;
					double nCH = caption.Size.Height;

					Point ptLocation = new Point();
					Size sizeSize = new Size();

					switch (caption.Dock)
					{
						case DockStyle.Top :
						{
							sizeSize = new Size(Math.Max(0, nWidth - nLefts - nRights), nCH);
							ptLocation = new Point(nX + nLefts, nY + nTopes);
							
							nTopes += nCH;
							break;
						}
						case DockStyle.Bottom :
						{
							sizeSize = new Size(Math.Max(0, nWidth- nLefts - nRights), nCH);
							ptLocation = new Point(nX + nLefts, nY + nHeight - nBottoms - nCH);
							
							nBottoms += nCH;
							break;
						}
						case DockStyle.Left :
						{
							sizeSize = new Size(nCW, Math.Max(0, nHeight - nTopes - nBottoms));
							ptLocation = new Point(nX + nLefts, nY + nTopes);
							
							nLefts += nCW;
							break;
						}
						case DockStyle.Right :
						{
							sizeSize = new Size(nCW, Math.Max(0, nHeight - nTopes - nBottoms));
							ptLocation = new Point(nX + nWidth - nRights - nCW, nY + nTopes);
							
							nRights += nCW;
							break;
						}
						// Fill takes whatever remains after the earlier docks and does not reduce
						// the remaining space. A later caption therefore overlaps it.
						case DockStyle.Fill :
						{
							sizeSize = new Size(Math.Max(0, nWidth - nLefts - nRights), Math.Max(0, nHeight - nTopes - nBottoms));
							ptLocation = new Point(nX + nLefts, nY + nTopes);
							break;
						}
					}

					caption.Location = ptLocation;
					// The sizes above are clamped at zero as they are built, because WPF's Size rejects
					// negative values. A negative size arises once the docked captions together take
					// more than the inner area, or the item is smaller than its stroke.
					caption.Size = sizeSize;
				}
			}

			Refresh();

			// Restores the undo flag saved on entry.
			AddFlow.TaskManager.SkipUndo = isSkipUndo;
		}
		#endregion
	}
}
