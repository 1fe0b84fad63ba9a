/*
 * Provides a flat button drawn with rounded or pill-shaped corners, an optional border, an opacity
 * setting and a hover text color, plus its own Disabled flag that blocks clicks and mouse-button
 * handling without using Enabled. OnPaint lets the base button draw first, then cuts the window
 * Region to the rounded outline, traces that outline in the parent's back color to soften its
 * edge, and draws the border inside it. The corner radius is kept at or below half the smaller
 * side, both when set and on every resize, while requestedRadius remembers the value asked for.
 * Mouse enter and leave swap ForeColor between the normal and hover colors.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;

namespace Lorbetra.Components
{
    public class CustomButton : Button
    {
        private int borderRadius = 40;
        /// <summary>
        /// The radius last asked for; resizing caps borderRadius at it, so a larger size lets the
        /// radius grow back to it.
        /// </summary>
        private int requestedRadius = 40;
        private int borderSize = 0;
        private Color borderColor = Color.PaleVioletRed;
        /// <summary>
        /// Fraction from 0 to 1 that is written into the alpha of the fore, border and back colors.
        /// </summary>
        private float opacity = 1.0f;
        /// <summary>
        /// Separate from Control.Enabled, so the button is painted the same; while set, the
        /// overridden mouse, focus and click handlers skip their base calls.
        /// </summary>
        private bool disabled;
        /// <summary>
        /// Set before TextColor is assigned in OnMouseEnter, which makes that assignment apply the
        /// hover color.
        /// </summary>
        private bool isHovered = false;

        // Fields for hover text color
        private Color hoverTextColor = Color.Empty;
        /// <summary>
        /// Holds the ForeColor captured on mouse enter, which is restored on mouse leave; an empty
        /// hoverTextColor means the text keeps its normal color while hovered.
        /// </summary>
        private Color tempTextColor = Color.Empty;

        [Category("Button Appearance")]
        [Description("The width of the button border in pixels")]
        [DefaultValue(0)]
        public int BorderSize
        {
            get { return borderSize; }
            set
            {
                // Negative sizes are ignored, and the previous value is kept.
                if (value >= 0)
                {
                    borderSize = value;
                    Invalidate();
                }
            }
        }

        [Category("Button Appearance")]
        [Description("The radius of the button corners in pixels")]
        [DefaultValue(40)]
        public int BorderRadius
        {
            get { return borderRadius; }
            set
            {
                // Cap the radius at half the smaller side to keep the pill shape
                int maxRadius = Math.Min(Width, Height) / 2;
                // Example: at the default 150 by 40 size, a requested 40 is stored as 20, which
                // gives half-circle ends; the request itself is kept for later resizes.
                requestedRadius = Math.Max(0, value);
                borderRadius = Math.Min(requestedRadius, maxRadius);
                Invalidate();
            }
        }

        [Category("Button Appearance")]
        [Description("The color of the button border")]
        [DefaultValue(typeof(Color), "PaleVioletRed")]
        public Color BorderColor
        {
            get { return borderColor; }
            set
            {
                borderColor = value;
                Invalidate();
            }
        }

        [Category("Button Appearance")]
        [Description("The background color of the button")]
        [DefaultValue(typeof(Color), "MediumSlateBlue")]
        public Color BackgroundColor
        {
            get { return BackColor; }
            set
            {
                BackColor = value;
                // Setting the hover and pressed colors to the same value keeps the flat background
                // steady under the mouse.
                FlatAppearance.MouseDownBackColor = value;
                FlatAppearance.MouseOverBackColor = value;
            }
        }

        [Category("Button Appearance")]
        [Description("The text color of the button")]
        [DefaultValue(typeof(Color), "White")]
        public Color TextColor
        {
            get { return ForeColor; }
            set
            {
                // While hovered, the argument is not used: ForeColor becomes the hover color, or
                // stays as it is when no hover color is set; otherwise ForeColor takes the value.
                ForeColor = isHovered ? hoverTextColor.IsEmpty ? TextColor : hoverTextColor : value;
            }
        }

        [Category("Button Appearance")]
        [Description("The opacity of the button (0.0 to 1.0)")]
        [DefaultValue(1.0f)]
        public float Opacity
        {
            get { return opacity; }
            set
            {
                // Clamped, so 1.5 becomes 1 and -0.3 becomes 0.
                opacity = Math.Max(0f, Math.Min(1f, value));
                UpdateColorsWithOpacity();
                Invalidate();
            }
        }

        [Category("Button Appearance")]
        [Description("Whether the button is disabled")]
        [DefaultValue(false)]
        public bool Disabled
        {
            get { return disabled; }
            set
            {
                disabled = value;
                Invalidate();
            }
        }

        [Category("Button Appearance")]
        [Description("The text color when hovering")]
        [DefaultValue(typeof(Color), "Empty")]
        public Color HoverTextColor
        {
            get { return hoverTextColor.IsEmpty ? TextColor : hoverTextColor; }
            set
            {
                hoverTextColor = value;
                Invalidate();
            }
        }

        public CustomButton()
        {
            InitializeButton();
        }

        private void InitializeButton()
        {
            // Initialize with default properties
            this.FlatStyle = FlatStyle.Flat;
            // The flat border is turned off because OnPaint draws its own border.
            this.FlatAppearance.BorderSize = 0;
            this.Size = new Size(150, 40);
            this.BackColor = Color.MediumSlateBlue;
            this.ForeColor = Color.White;
            this.FlatAppearance.MouseDownBackColor = Color.MediumSlateBlue;
            this.FlatAppearance.MouseOverBackColor = Color.MediumSlateBlue;

            // Event subscriptions
            this.Resize += Button_Resize;

            this.AutoEllipsis = true;
            this.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.ImageAlign = ContentAlignment.MiddleLeft;
            this.TextAlign = ContentAlignment.MiddleLeft;
            this.TabStop = false; // Remove tab stop

            // Disable default button behavior for focus states
            NotifyDefault(false);

            // Set control styles for better rendering
            this.SetStyle(ControlStyles.AllPaintingInWmPaint |
                         ControlStyles.DoubleBuffer |
                         ControlStyles.ResizeRedraw |
                         ControlStyles.UserPaint |
                         ControlStyles.SupportsTransparentBackColor |
                         ControlStyles.Selectable, true);
        }

        // Apply opacity to the background color
        private void UpdateBackColor()
        {
            // BackgroundColor reads BackColor, so the current back color keeps its RGB and only
            // its alpha is replaced.
            this.BackColor = ApplyOpacity(BackgroundColor, opacity);
            FlatAppearance.MouseDownBackColor = this.BackColor;
            FlatAppearance.MouseOverBackColor = this.BackColor;
        }

        /// <summary>
        /// Replaces the alpha rather than scaling it: opacity 0.5 gives (int)127.5 = 127, whatever
        /// the color's previous alpha.
        /// </summary>
        private Color ApplyOpacity(Color color, float opacity)
        {
            return Color.FromArgb(
                (int)(255 * opacity),
                color.R,
                color.G,
                color.B);
        }

        // Update colors when changing opacity
        private void UpdateColorsWithOpacity()
        {
            // Each call takes the current colors as input and changes only their alpha; the RGB
            // parts stay the same.
            this.ForeColor = ApplyOpacity(this.ForeColor, opacity);
            borderColor = ApplyOpacity(borderColor, opacity);
            UpdateBackColor();
        }

        private void Button_Resize(object? sender, EventArgs e)
        {
            // Ensure border radius never exceeds what would create a complete pill shape, and
            // never stays below the requested radius where the size allows it
            int maxRadius = Math.Min(Width, Height) / 2;
            // Example: a requested 40 at 150 by 40 stays at 20; growing to 150 by 100 raises the
            // limit to 50, so the radius returns to 40.
            if (borderRadius != Math.Min(requestedRadius, maxRadius))
            {
                borderRadius = Math.Min(requestedRadius, maxRadius);
                Invalidate();
            }
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            if (!disabled)
            {
                base.OnMouseEnter(e);
            }
            // isHovered must be true before the TextColor assignment, because the setter then
            // applies the hover color regardless of its argument; this happens even while Disabled
            // is set.
            isHovered = true;
            tempTextColor = TextColor;
            TextColor = hoverTextColor.IsEmpty ? TextColor : hoverTextColor;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            if (!disabled)
            {
                base.OnMouseLeave(e);
            }
            isHovered = false;
            // isHovered is already false, so the setter applies the color saved on entry.
            TextColor = tempTextColor;
        }

        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            if (!disabled)
            {
                base.OnMouseDown(mevent);
            }
        }

        protected override void OnMouseUp(MouseEventArgs mevent)
        {
            if (!disabled)
            {
                base.OnMouseUp(mevent);
            }
        }

        /// <summary>
        /// Disable focus cues (dotted outline)
        /// </summary>
        protected override bool ShowFocusCues => false;

        /// <summary>
        /// Override focus behavior to prevent visual focus states
        /// </summary>
        protected override void OnGotFocus(EventArgs e)
        {
            if (!disabled)
            {
                base.OnGotFocus(e);
            }
            // Don't apply any focus visuals
            Invalidate();
        }

        /// <summary>
        /// Override lost focus behavior
        /// </summary>
        protected override void OnLostFocus(EventArgs e)
        {
            if (!disabled)
            {
                base.OnLostFocus(e);
            }
            Invalidate();
        }

        /// <summary>
        /// Suppress clicks while disabled
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            // The Click event is raised only when Disabled is false; the repaint happens either
            // way.
            if (!disabled)
            {
                base.OnClick(e);
            }
            Invalidate();
        }

        /// <summary>
        /// Prevent this button from becoming the default button
        /// </summary>
        public override void NotifyDefault(bool value)
        {
            // Override to prevent default button behavior
        }

        /// <summary>
        /// Builds a rounded outline from four 90-degree arcs; GraphicsPath joins each arc to the
        /// next with a straight line, which forms the straight edges.
        /// </summary>
        private GraphicsPath GetFigurePath(Rectangle rect, float radius)
        {
            GraphicsPath path = new GraphicsPath();

            // Plain rectangle when there is no rounding or no area
            if (radius <= 0 || rect.Width <= 0 || rect.Height <= 0)
            {
                path.AddRectangle(rect);
                return path;
            }

            // Arc diameter, capped at the smaller side of the rectangle
            float pillRadius = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height));

            // pillRadius holds the arc diameter: radius 20 on a 150 by 40 rectangle gives 40,
            // equal to the height, so the ends are full semicircles.
            path.StartFigure();
            path.AddArc(rect.X, rect.Y, pillRadius, pillRadius, 180, 90); // Top-left
            path.AddArc(rect.Right - pillRadius, rect.Y, pillRadius, pillRadius, 270, 90); // Top-right 
            path.AddArc(rect.Right - pillRadius, rect.Bottom - pillRadius, pillRadius, pillRadius, 0, 90); // Bottom-right
            path.AddArc(rect.X, rect.Bottom - pillRadius, pillRadius, pillRadius, 90, 90); // Bottom-left
            path.CloseFigure();

            return path;
        }

        protected override void OnPaint(PaintEventArgs pevent)
        {
            // The base button paints the background, image and text first, and the shaping below
            // is drawn over them.
            base.OnPaint(pevent);
            if (pevent?.Graphics == null) return;

            Rectangle rectSurface = ClientRectangle;
            // The border outline sits borderSize pixels inside the edge; for example, border 2 on
            // 150 by 40 gives (2, 2, 146, 36), with the radius reduced by 2.
            Rectangle rectBorder = Rectangle.Inflate(rectSurface, -borderSize, -borderSize);
            // With no border, a 2-pixel ring is still drawn along the outline.
            int smoothSize = borderSize > 0 ? borderSize : 2;

            // Rounded button
            if (borderRadius > 2)
            {
                // The ring is drawn in the parent's back color, or the system control color
                // without a parent, so the clipped edge blends into its surroundings.
                using (GraphicsPath pathSurface = GetFigurePath(rectSurface, borderRadius))
                using (GraphicsPath pathBorder = GetFigurePath(rectBorder, borderRadius - borderSize))
                using (Pen penSurface = new Pen(Parent?.BackColor ?? SystemColors.Control, smoothSize))
                using (Pen penBorder = new Pen(borderColor, borderSize))
                {
                    pevent.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
                    // The Region is rebuilt on every paint, so it follows size and radius changes
                    // without other bookkeeping.
                    Region = new Region(pathSurface);
                    pevent.Graphics.DrawPath(penSurface, pathSurface);
                    if (borderSize >= 1)
                        pevent.Graphics.DrawPath(penBorder, pathBorder);
                }
            }
            else
            {
                // Rectangular button
                pevent.Graphics.SmoothingMode = SmoothingMode.None;
                // Radii of 2 or less are drawn square, with no anti-aliasing.
                Region = new Region(rectSurface);
                if (borderSize >= 1)
                {
                    using (Pen penBorder = new Pen(borderColor, borderSize))
                    {
                        // Inset alignment keeps the full pen width inside the control.
                        penBorder.Alignment = PenAlignment.Inset;
                        pevent.Graphics.DrawRectangle(penBorder, 0, 0, Width - 1, Height - 1);
                    }
                }
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);

            // The edge ring is drawn in the parent's back color, so a change there needs a
            // repaint.
            if (Parent != null)
                Parent.BackColorChanged += Container_BackColorChanged;
        }

        protected override void OnHandleDestroyed(EventArgs e)
        {
            if (Parent != null)
                Parent.BackColorChanged -= Container_BackColorChanged;

            base.OnHandleDestroyed(e);
        }

        private void Container_BackColorChanged(object? sender, EventArgs e)
        {
            Invalidate();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Detaches the handlers added in InitializeButton and OnHandleCreated.
                this.Resize -= Button_Resize;

                if (Parent != null)
                    Parent.BackColorChanged -= Container_BackColorChanged;
            }
            base.Dispose(disposing);
        }
    }
}
