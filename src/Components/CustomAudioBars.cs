/*
 * Draws three capsule-shaped bars side by side, each centered vertically, whose heights jump to
 * new random values around the current Level. UpdateBarHeights turns Level and the control size
 * into three height fractions stored in barHeights. UpdateControlRegion and OnPaint both read
 * those fractions and compute the same bar rectangles: the first cuts the window Region to the
 * capsules and the second fills them. Heights are drawn anew only when Level, BarSpacing or the
 * size changes, so an ordinary repaint shows the same bars. The Region is applied only after a
 * window handle exists.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;

namespace Lorbetra.Components
{
    [ToolboxItem(true)]
    public class CustomAudioBars : Control
    {
        private Color barColor = Color.LimeGreen;
        private int barSpacing = 5;
        private int cornerRadius = 5;
        private float level;
        /// <summary>
        /// Source of the per-bar variation; each UpdateBarHeights call at an audible level draws
        /// three new values from it.
        /// </summary>
        private Random random = new Random();
        /// <summary>
        /// One entry per bar, each a fraction of the control height; the drawing loops use a fixed
        /// count of 3 that must match this length.
        /// </summary>
        private float[] barHeights = new float[3];

        [Category("Appearance")]
        [Description("Audio level between 0 (silent) and 1 (maximum)")]
        [DefaultValue(0.0f)]
        public float Level
        {
            get { return level; }
            set
            {
                float newValue = Math.Min(1.0f, Math.Max(0.0f, value));
                // Use a small epsilon for float comparison to avoid thrashing repaints on tiny changes
                if (Math.Abs(level - newValue) > 0.0001f)
                {
                    level = newValue;
                    // The new heights must exist before the Region is rebuilt, because
                    // UpdateControlRegion reads barHeights.
                    UpdateBarHeights();
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Color of the audio bars")]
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
        [Description("Spacing between bars")]
        [DefaultValue(5)]
        public int BarSpacing
        {
            get { return barSpacing; }
            set
            {
                int newValue = Math.Max(0, value);
                if (barSpacing != newValue)
                {
                    barSpacing = newValue;
                    // Spacing changes the bar width, and the bar width sets the minimum height
                    // fraction, so the heights are recomputed too.
                    UpdateBarHeights();
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        [Category("Appearance")]
        [Description("Corner radius for rounded bars")]
        [DefaultValue(5)]
        public int CornerRadius
        {
            get { return cornerRadius; }
            set
            {
                int newValue = Math.Max(0, value);
                if (cornerRadius != newValue)
                {
                    cornerRadius = newValue;
                    UpdateControlRegion();
                    Invalidate();
                }
            }
        }

        public CustomAudioBars()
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

            this.BackColor = Color.Transparent;
            // At this default size with spacing 5, each bar is (60 - 10) / 3 = 16 pixels wide.
            this.Size = new Size(60, 40);
            UpdateBarHeights();
            UpdateControlRegion();
        }

        /// <summary>
        /// Fills barHeights with fractions of Height: all at the minimum when silent, otherwise
        /// random values between 60% and 100% of the way from the minimum to a ceiling set by
        /// Level.
        /// </summary>
        private void UpdateBarHeights()
        {
            // The minimum is one bar width, so a bar at the minimum is a circle; the default 60 by
            // 40 size gives 16 / 40 = 0.4.
            const int barCount = 3;

            // Minimum height: one bar width, as a fraction of the total height
            float minHeight = (float)Math.Max(1, (Width - (barSpacing * (barCount - 1))) / barCount) / Height;

            // Generate random variations based on current level
            if (level <= 0.001f) // Very low audio level - idle state
            {
                // Levels up to 0.001 count as silence and leave three equal circles.
                for (int i = 0; i < barHeights.Length; i++)
                {
                    barHeights[i] = minHeight; // All bars at minimum height
                }
                return;
            }

            // When audio is detected, create varied bar heights
            // The overall level determines the "height" of the visualization
            float maxHeight = Math.Min(level, 1.0f);

            // Ensure minimum height for visibility when audio is detected
            if (maxHeight < minHeight)
            {
                // Example with minimum 0.4: Level 0.2 would put the ceiling below the minimum, so
                // the ceiling is lifted to 0.4 + 0.06 = 0.46.
                maxHeight = minHeight + (level * 0.3f); // Enhance visibility
            }

            for (int i = 0; i < barHeights.Length; i++)
            {
                // Create random variation between minHeight and maxHeight
                // Each bar gets a different random height to make it dynamic
                float randomFactor = 0.6f + (float)random.NextDouble() * 0.4f; // Range: 0.6 to 1.0
                // Example with minimum 0.4 and Level 0.8: factors from 0.6 to 1.0 give fractions
                // from 0.64 to 0.8, that is 25 to 32 pixels on a 40-pixel control.
                float barHeight = minHeight + (maxHeight - minHeight) * randomFactor;

                // Keeps each fraction at or below the ceiling, even with float rounding.
                barHeights[i] = Math.Min(barHeight, maxHeight);
            }
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // Bar width depends on Width, so a resize draws new random heights as well as a new
            // outline.
            UpdateBarHeights();
            UpdateControlRegion();
        }

        private void UpdateControlRegion()
        {
            if (Width <= 0 || Height <= 0) return;
            // Before the handle exists nothing is built; OnHandleCreated calls this method again.
            if (!IsHandleCreated) return;

            using (var path = new GraphicsPath())
            {
                int barCount = 3;
                int totalSpacing = barSpacing * (barCount - 1);
                // Integer division drops the remainder: width 60 with spacing 5 puts the bars at x
                // 0, 21 and 42, ending at 58 and leaving 2 pixels unused.
                int barWidth = Math.Max(1, (Width - totalSpacing) / barCount);
                int minBarHeight = barWidth;

                for (int i = 0; i < barCount; i++)
                {
                    float heightFactor = barHeights[i];
                    // A bar is never shorter than its width, so the capsule always has room for
                    // both end arcs.
                    int barHeight = Math.Max(minBarHeight, (int)(heightFactor * Height));

                    int x = i * (barWidth + barSpacing);
                    // Centers the bar vertically; for example, a 25-pixel bar in a 40-pixel
                    // control starts at (40 - 25) / 2 = 7.
                    int y = (Height - barHeight) / 2;

                    var barRect = new RectangleF(x, y, barWidth, barHeight);
                    float barRadius = barWidth / 2f;

                    using (var barPath = CreateSmoothCapsuleShape(barRect, barRadius))
                    {
                        path.AddPath(barPath, false);
                    }
                }

                // Clone to prevent reference issues
                if (IsHandleCreated)
                {
                    // The previous Region is held so it can be disposed after the replacement is
                    // assigned.
                    var oldRegion = Region;
                    using (var clonedPath = (GraphicsPath)path.Clone())
                    {
                        Region = new Region(clonedPath);
                    }
                    oldRegion?.Dispose();
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (e?.Graphics == null) return;

            // Set high quality rendering
            e.Graphics.SmoothingMode = SmoothingMode.HighQuality;
            e.Graphics.CompositingQuality = CompositingQuality.HighQuality;
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
            e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;

            // Clear background
            e.Graphics.Clear(Color.Transparent);

            // Uses the same layout arithmetic as UpdateControlRegion, so the fill matches the
            // clipping outline.
            int barCount = 3;
            int totalSpacing = barSpacing * (barCount - 1);
            int barWidth = Math.Max(1, (Width - totalSpacing) / barCount);
            int minBarHeight = barWidth;

            using (var brush = new SolidBrush(barColor))
            {
                for (int i = 0; i < barCount; i++)
                {
                    float heightFactor = barHeights[i];
                    int barHeight = Math.Max(minBarHeight, (int)(heightFactor * Height));

                    float x = i * (barWidth + barSpacing);
                    float y = (Height - barHeight) / 2f;

                    var barRect = new RectangleF(x, y, barWidth, barHeight);
                    float barRadius = barWidth / 2f; // Full capsule shape

                    using (var barPath = CreateSmoothCapsuleShape(barRect, barRadius))
                    {
                        e.Graphics.FillPath(brush, barPath);
                    }
                }
            }
        }

        /// <summary>
        /// Builds a vertical capsule from a semicircle on top, straight sides and a semicircle at
        /// the bottom; the caller disposes the returned path.
        /// </summary>
        private GraphicsPath CreateSmoothCapsuleShape(RectangleF bounds, float radius)
        {
            var path = new GraphicsPath();

            // Ensure we have valid dimensions
            if (bounds.Width <= 0 || bounds.Height <= 0)
                return path;

            // Ensure radius is appropriate
            float diameter = radius * 2;
            // The diameter is limited first by the width and then by the height, so the arcs
            // always fit inside the bounds.
            if (diameter > bounds.Width)
            {
                diameter = bounds.Width;
                radius = diameter / 2f;
            }

            if (diameter > bounds.Height)
            {
                diameter = bounds.Height;
                radius = diameter / 2f;
            }

            try
            {
                // If it's hardly taller than its diameter, draw an ellipse
                if (bounds.Height <= diameter + 0.1f)
                {
                    // Example: at the minimum height of one bar width, 16 by 16, this produces a
                    // circle.
                    path.AddEllipse(bounds);
                }
                else
                {
                    // Create a smooth capsule using precise arc geometry
                    path.StartFigure();

                    // Top half of the capsule (180 to 360 degrees)
                    var topRect = new RectangleF(bounds.X, bounds.Y, diameter, diameter);
                    // Sweeps 180 degrees clockwise from the left point, over the top, to the right
                    // point.
                    path.AddArc(topRect, 180, 180);

                    // Right edge (straight line down)
                    path.AddLine(bounds.Right, bounds.Y + radius, bounds.Right, bounds.Bottom - radius);

                    // Bottom half of the capsule (0 to 180 degrees)
                    var bottomRect = new RectangleF(bounds.X, bounds.Bottom - diameter, diameter, diameter);
                    // Continues from the right point at 0 degrees, around the bottom, to the left
                    // point at 180.
                    path.AddArc(bottomRect, 0, 180);

                    // Left edge (completes the shape)
                    path.AddLine(bounds.X, bounds.Bottom - radius, bounds.X, bounds.Y + radius);

                    path.CloseFigure();
                }
            }
            catch
            {
                // Fallback to simple ellipse if anything goes wrong
                path.Reset();
                // An exception partway through can leave a partial figure, so the path is cleared
                // and replaced by the ellipse of the bounds.
                path.AddEllipse(bounds);
            }

            return path;
        }

        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            base.SetBoundsCore(x, y, width, height, specified);
            // A bounds change on a live window randomizes the heights again and rebuilds the
            // outline.
            if (IsHandleCreated)
            {
                UpdateBarHeights();
                UpdateControlRegion();
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            UpdateControlRegion();
            // The background is transparent, so a change of the parent's color needs a repaint;
            // the handler is detached in OnHandleDestroyed and Dispose.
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

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (Parent != null)
                    Parent.BackColorChanged -= Parent_BackColorChanged;
                // This control keeps no separate path, so the current Region is what gets released
                // here.
                Region?.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
