/*
 * Draws one level-meter bar that grows upward from the control's bottom edge, with its filled
 * height proportional to Level and its shape a rounded rectangle. UpdateControlRegion and OnPaint
 * use the same height formula, so the window Region is cut to the same outline that OnPaint fills,
 * and the area above the bar lies outside the Region. Numeric setters clamp their input, and every
 * setter that changes something requests a repaint; those that change the geometry also rebuild
 * the Region. The Region is applied only once a window handle exists, which is why OnHandleCreated
 * and SetBoundsCore rebuild it again.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;

namespace Lorbetra.Components
{
    [ToolboxItem(true)]
    public class CustomAudioBar : Control
    {
        /// <summary>
        /// Used only for the solid fill, that is, when UseGradient is false or the bar is at most
        /// one pixel tall.
        /// </summary>
        private Color barColor = Color.LimeGreen;
        private Color topColor = Color.LimeGreen;
        private Color bottomColor = Color.Green;
        private bool useGradient = true;
        /// <summary>
        /// Fraction of the control height the bar fills, kept between 0 and 1 by the Level setter.
        /// </summary>
        private float level;
        /// <summary>
        /// Also sets the bar's minimum height, because OnPaint and UpdateControlRegion never make
        /// it shorter than twice this value; 5 gives at least 10 pixels even at silence.
        /// </summary>
        private int cornerRadius = 5;
        private int barWidth = 20;
        private int maxBarHeight = 100;
        /// <summary>
        /// Outline from the last UpdateControlRegion call; the previous path is disposed before
        /// each rebuild and again in Dispose.
        /// </summary>
        private GraphicsPath? controlRegion;

        [Category("Appearance")]
        [Description("Audio level between 0 (silent) and 1 (maximum)")]
        [DefaultValue(0.0f)]
        public float Level
        {
            get { return level; }
            set
            {
                // Clamps to the meter's range, so 1.3 becomes 1.0 and -0.2 becomes 0.
                float newValue = Math.Min(1.0f, Math.Max(0.0f, value));
                // Use a small epsilon for float comparison to avoid thrashing repaints on tiny changes
                if (Math.Abs(level - newValue) > 0.0001f)
                {
                    level = newValue;
                    // Level changes the bar's height, so the Region is rebuilt before the repaint;
                    // otherwise a taller fill would be clipped to the old outline.
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Color of the audio bar (used when UseGradient is false)")]
        [DefaultValue(typeof(Color), "LimeGreen")]
        public Color BarColor
        {
            get { return barColor; }
            set
            {
                if (barColor != value)
                {
                    barColor = value;
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Top color for gradient (lighter color at top)")]
        [DefaultValue(typeof(Color), "LimeGreen")]
        public Color TopColor
        {
            get { return topColor; }
            set
            {
                if (topColor != value)
                {
                    topColor = value;
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Bottom color for gradient (darker color at bottom)")]
        [DefaultValue(typeof(Color), "Green")]
        public Color BottomColor
        {
            get { return bottomColor; }
            set
            {
                if (bottomColor != value)
                {
                    bottomColor = value;
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Use gradient colors instead of solid color")]
        [DefaultValue(true)]
        public bool UseGradient
        {
            get { return useGradient; }
            set
            {
                if (useGradient != value)
                {
                    useGradient = value;
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Width of the audio bar")]
        [DefaultValue(20)]
        public int BarWidth
        {
            get { return barWidth; }
            set
            {
                // Zero or negative widths become 1, so the bar is at least one pixel wide.
                int newValue = Math.Max(1, value);
                if (barWidth != newValue)
                {
                    barWidth = newValue;
                    // The bar spans the whole control width, so the control is resized to match;
                    // when the size actually changes, SetBoundsCore and OnResize rebuild the
                    // Region as well.
                    this.Width = barWidth;
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Maximum height of the audio bar")]
        [DefaultValue(100)]
        public int MaxBarHeight
        {
            get { return maxBarHeight; }
            set
            {
                int newValue = Math.Max(1, value);
                if (maxBarHeight != newValue)
                {
                    maxBarHeight = newValue;
                    // Like BarWidth, this resizes the control, and the control height is the scale
                    // Level is measured against.
                    this.Height = maxBarHeight;
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Corner radius for rounded bar")]
        [DefaultValue(5)]
        public int CornerRadius
        {
            get { return cornerRadius; }
            set
            {
                // Negative radii become 0, which CreateRoundedRectangle draws as a plain
                // rectangle.
                int newValue = Math.Max(0, value);
                if (cornerRadius != newValue)
                {
                    cornerRadius = newValue;
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        public CustomAudioBar()
        {
            InitializeControl();
        }

        private void InitializeControl()
        {
            // Set optimal control styles for complex drawing
            this.SetStyle(ControlStyles.AllPaintingInWmPaint |
                         ControlStyles.OptimizedDoubleBuffer |
                         ControlStyles.DoubleBuffer |
                         ControlStyles.ResizeRedraw |
                         ControlStyles.UserPaint |
                         ControlStyles.SupportsTransparentBackColor, true);

            // With SupportsTransparentBackColor set, the parent shows through wherever the bar is
            // not filled.
            this.BackColor = Color.Transparent;
            // Starts at the default bar dimensions of 20 by 100 pixels.
            this.Size = new Size(barWidth, maxBarHeight);
            UpdateControlRegion();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            UpdateControlRegion();
        }

        private void UpdateControlRegion()
        {
            // A control with no area has no outline to build, so the previous Region stays in
            // place.
            if (Width <= 0 || Height <= 0) return;

            controlRegion?.Dispose();
            controlRegion = new GraphicsPath();

            // Calculate bar dimensions - ensure minimum height for visibility
            int barHeight = Math.Max(cornerRadius * 2, (int)(level * Height));
            int barX = 0;
            // Example: Height 100 and Level 0.42 give (int)42 = 42 pixels, placed from y 58 down
            // to 100; at Level 0 with radius 5, the bar is still 10 pixels tall.
            int barY = Height - barHeight;

            // Add rounded bar to control region
            var barRect = new RectangleF(barX, barY, Width, barHeight);
            using (var barPath = CreateRoundedRectangle(barRect, cornerRadius))
            {
                controlRegion.AddPath(barPath, false);
            }

            // Without a handle only the path is built; OnHandleCreated calls this method again so
            // the outline is applied then.
            if (IsHandleCreated)
                Region = new Region(controlRegion);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Nothing is drawn without a Graphics object.
            if (e?.Graphics == null) return;

            // Set high quality rendering
            e.Graphics.SmoothingMode = SmoothingMode.HighQuality;
            e.Graphics.CompositingQuality = CompositingQuality.HighQuality;
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
            e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;

            // Clear background
            e.Graphics.Clear(Color.Transparent);

            // Calculate bar dimensions - ensure minimum height for visibility
            int barHeight = Math.Max(cornerRadius * 2, (int)(level * Height));
            // Uses the same height formula as UpdateControlRegion, so the fill lines up with the
            // clipping outline.
            float barX = 0;
            float barY = Height - barHeight;

            // Create bar path
            var barRect = new RectangleF(barX, barY, Width, barHeight);
            using (var barPath = CreateRoundedRectangle(barRect, cornerRadius))
            {
                // The gradient spans the bar's own rectangle, not the whole control, so TopColor
                // sits at the bar's current top at any level; bars one pixel tall or less use the
                // solid BarColor brush.
                if (useGradient && barHeight > 1)
                {
                    // Gradient runs from topColor at the top to bottomColor at the bottom
                    using (var gradientBrush = new LinearGradientBrush(
                        new PointF(barRect.X, barRect.Y),
                        new PointF(barRect.X, barRect.Bottom),
                        topColor, bottomColor))
                    {
                        e.Graphics.FillPath(gradientBrush, barPath);
                    }
                }
                else
                {
                    using (var solidBrush = new SolidBrush(barColor))
                    {
                        e.Graphics.FillPath(solidBrush, barPath);
                    }
                }
            }
        }

        /// <summary>
        /// Builds a closed rounded-rectangle outline from four quarter arcs joined by straight
        /// edges; the caller owns and disposes the returned path.
        /// </summary>
        private GraphicsPath CreateRoundedRectangle(RectangleF bounds, float radius)
        {
            var path = new GraphicsPath();

            // Ensure we have valid dimensions
            if (bounds.Width <= 0 || bounds.Height <= 0)
                return path;

            // Ensure radius doesn't exceed half the smallest dimension
            radius = Math.Min(radius, Math.Min(bounds.Width / 2f, bounds.Height / 2f));

            // The radius was capped just above at half the smaller side, so a 20 by 10 bar with
            // radius 5 keeps 5 and its short ends become full semicircles; a radius of 0 returns a
            // plain rectangle.
            if (radius <= 0)
            {
                path.AddRectangle(bounds);
                return path;
            }

            // Create rounded rectangle path
            try
            {
                // Each arc's bounding box is a square of side d in a corner, and the start angles
                // go clockwise from 180 (left) through 270 (top), 0 (right) and 90 (bottom).
                float d = radius * 2;

                // Top-left arc
                path.StartFigure();
                path.AddArc(bounds.X, bounds.Y, d, d, 180, 90);

                // Top edge
                path.AddLine(bounds.X + radius, bounds.Y, bounds.Right - radius, bounds.Y);

                // Top-right arc
                path.AddArc(bounds.Right - d, bounds.Y, d, d, 270, 90);

                // Right edge
                path.AddLine(bounds.Right, bounds.Y + radius, bounds.Right, bounds.Bottom - radius);

                // Bottom-right arc
                path.AddArc(bounds.Right - d, bounds.Bottom - d, d, d, 0, 90);

                // Bottom edge
                path.AddLine(bounds.Right - radius, bounds.Bottom, bounds.X + radius, bounds.Bottom);

                // Bottom-left arc
                path.AddArc(bounds.X, bounds.Bottom - d, d, d, 90, 90);

                // Left edge
                path.AddLine(bounds.X, bounds.Bottom - radius, bounds.X, bounds.Y + radius);

                path.CloseFigure();
            }
            catch
            {
                // Fallback to simple rectangle if arc creation fails
                path.Reset();
                // An exception while adding arcs can leave a partial figure, so the path is
                // cleared and replaced by the plain bounds.
                path.AddRectangle(bounds);
            }

            return path;
        }

        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            // After a bounds change on a live window, the outline is rebuilt at the new size.
            base.SetBoundsCore(x, y, width, height, specified);
            if (IsHandleCreated)
                UpdateControlRegion();
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            UpdateControlRegion();
            // The control is transparent, so a new parent back color needs a repaint to show
            // through; the handler is detached again in OnHandleDestroyed and Dispose.
            if (Parent != null)
                Parent.BackColorChanged += Parent_BackColorChanged;
        }

        protected override void OnHandleDestroyed(EventArgs e)
        {
            if (Parent != null)
                Parent.BackColorChanged -= Parent_BackColorChanged;
            base.OnHandleDestroyed(e);
        }

        private void Parent_BackColorChanged(object? sender, EventArgs e)
        {
            Invalidate();
        }

        /// <summary>
        /// Detaches from the parent and releases the cached outline path before the base control
        /// cleans up.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (Parent != null)
                    Parent.BackColorChanged -= Parent_BackColorChanged;
                controlRegion?.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
